' Wraps a WPF TextBox (TextBox1) in a user control that applies a colour theme from a settings
' file, remaps the decimal keys to the current UI culture's separator, and, when numeric mode is
' on, rewrites fractions such as 3/8 or, in inch mode, 1 3/4 as decimals. The conversion runs on
' Enter or Tab in KeyDownSub and again in LostFocusSub. GotFocus saves the text that KeyDownSub
' restores when inch input is still not numeric. UM, FormatSt and AutoEnter are Shared, so every
' instance reads the same unit, format string and auto-enter switch. Theme reads the settings XML
' that the constructor's theme loading depends on.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.Data
Imports System.xml
Imports System.IO

Public Class PowerTextBox

#Region "DECLARATION"
    ''' <summary>
    ''' Unit name, compared case-insensitively with "INCH". It is Shared, so setting UMProperty on
    ''' any instance changes it for all of them. While it is Nothing, ToUpper throws inside the Try
    ''' blocks, and those handlers skip all fraction conversion.
    ''' </summary>
    Shared Public UM As String
    ''' <summary>
    ''' Format string passed to VB Format for every number that a fraction conversion produces, in
    ''' all instances.
    ''' </summary>
    Shared Public FormatSt As String
    ''' <summary>
    ''' Global switch that TextBox1_KeyUp combines with the per-instance EnterOnKeyUp; both must be
    ''' True before a synthetic Enter is raised.
    ''' </summary>
    Shared Public AutoEnter As Boolean
    Dim isNumericContent As Boolean
    ''' <summary>
    ''' Snapshot taken in GotFocus. KeyDownSub writes it back when inch-mode text is still not
    ''' numeric after conversion.
    ''' </summary>
    Dim preText As String
    Dim IsReadOnlyContent As Boolean
    Public Property EnterOnKeyUp As Boolean
#End Region

    Public Sub New()

        InitializeComponent()
        ' Return the path of the application and load the theme
        Try
            ' A missing or unreadable settings file, or a failure in GetAppPath, is swallowed
            ' here, so the control keeps its default resources.
            CaricaTema()
        Catch ex As Exception
        End Try

        ' Reads TextBox1.Text and writes it back through the Text property, so the contents do not
        ' change.
        Text = TextBox1.Text
        isNumericContent = False
        ' Makes TextBox1 a tab stop, which also turns on the first-click swallowing in
        ' TextBox1_PreviewMouseLeftButtonDown.
        tabStopInternal = True
    End Sub

    ''' <summary>
    ''' Returns the assembly's folder without a trailing backslash by scanning back from the end to
    ''' the last "\". For example, C:\App\Lib.dll gives C:\App. If the path has no backslash, c
    ''' reaches -1 and Substring throws.
    ''' </summary>
    Private Function GetAppPath() As String
        Dim tmp As String
        Dim c As Integer
        tmp = System.Reflection.Assembly.GetExecutingAssembly.Location
        c = tmp.Length - 1
        Do While Not tmp.Substring(c, 1) = "\"
            c = c - 1
        Loop
        tmp = tmp.Substring(0, c)
        Return tmp
    End Function

    Private Sub CaricaTema()

        Dim path As String = GetAppPath() & "\settings\settings.xml"
        Dim el As New Theme(path)

        ' Matching is case-insensitive through ToUpper. Each known colour clears the merged
        ' dictionaries before adding its one dictionary, so themes never stack. An unknown value
        ' leaves the resources as they are.
        Select Case el.ColorTheme.ToUpper

            Case "GREEN"
                Me.Resources.MergedDictionaries.Clear()
                Dim uri As New Uri("./DiscoveryGreen.Xaml", UriKind.RelativeOrAbsolute)
                Dim dic As New ResourceDictionary()
                dic.Source = uri
                Me.Resources.MergedDictionaries.Add(dic)
            Case "RED"
                Me.Resources.MergedDictionaries.Clear()
                Dim uri As New Uri("./DiscoveryRed.Xaml", UriKind.RelativeOrAbsolute)
                Dim dic As New ResourceDictionary()
                dic.Source = uri
                Me.Resources.MergedDictionaries.Add(dic)
            Case "WHITE"
                Me.Resources.MergedDictionaries.Clear()
                Dim uri As New Uri("./DiscoveryWhite.Xaml", UriKind.RelativeOrAbsolute)
                Dim dic As New ResourceDictionary()
                dic.Source = uri
                Me.Resources.MergedDictionaries.Add(dic)
            Case "BLUE"
                Me.Resources.MergedDictionaries.Clear()
                Dim uri As New Uri("./DiscoveryBlue.Xaml", UriKind.RelativeOrAbsolute)
                Dim dic As New ResourceDictionary()
                dic.Source = uri
                Me.Resources.MergedDictionaries.Add(dic)
            Case "YELLOW"
                Me.Resources.MergedDictionaries.Clear()
                Dim uri As New Uri("./DiscoveryYellow.Xaml", UriKind.RelativeOrAbsolute)
                Dim dic As New ResourceDictionary()
                dic.Source = uri
                Me.Resources.MergedDictionaries.Add(dic)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Keeps the backing field and TextBox1.IsReadOnly in step, so reading the property reports
    ''' what was last set.
    ''' </summary>
    Public Property IsReadOnlyProperty As Boolean
        Set(value As Boolean)
            IsReadOnlyContent = value
            TextBox1.IsReadOnly = value
        End Set
        Get
            Return IsReadOnlyContent
        End Get
    End Property

    ''' <summary>
    ''' The name that 002's frmWizard sets in XAML.
    ''' </summary>
    Public Property IsReadOnly As Boolean
        Set(v As Boolean)
            IsReadOnlyProperty = v
        End Set
        Get
            Return IsReadOnlyProperty
        End Get
    End Property

    ''' <summary>
    ''' Only flags the mode. KeyDownSub and LostFocusSub test it before normalising separators or
    ''' converting fractions; the separator remapping in PreviewKeyDown ignores it.
    ''' </summary>
    Public Property isNumericProperty As Boolean
        Set(value As Boolean)
            isNumericContent = value
        End Set
        Get
            Return isNumericContent
        End Get
    End Property

    Public Property Text As String
        Set(value As String)
            TextBox1.Text = value
        End Set
        Get
            Return TextBox1.Text
        End Get
    End Property

    Public Property UMProperty As String
        Set(value As String)
            UM = value
        End Set
        Get
            Return UM
        End Get
    End Property

    Private Sub TextBox1_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles TextBox1.PreviewKeyDown

        ' When the whole text is selected, and also when the text is empty, the key is left alone,
        ' so typing replaces the selection normally.
        If DirectCast(sender, TextBox).SelectedText = DirectCast(sender, TextBox).Text Then

        Else
            'Se viene premuto il separatore decimale, in base al separatore decimale impostato nel sistema setta la , o . correttamente
            If (e.Key = Key.OemPeriod) Then
                ' With a comma separator, the period key is suppressed and a comma is inserted at
                ' the caret instead. For example, "12" with the caret at 2 becomes "12," with the
                ' caret at 3.
                If (Globalization.CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator = ",") Then
                    Dim temp1 As Key = e.Key
                    e.Handled = True
                    Dim temp2 As Integer
                    temp2 = DirectCast(sender, TextBox).SelectionStart
                    DirectCast(sender, TextBox).Text = DirectCast(sender, TextBox).Text.Insert(temp2, ",")
                    DirectCast(sender, TextBox).SelectionStart = temp2 + 1
                End If
            End If
            ' The Decimal key gets the same comma treatment as the period key above.
            If (e.Key = Key.Decimal) Then
                If (Globalization.CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator = ",") Then
                    Dim temp1 As Key = e.Key
                    e.Handled = True
                    Dim temp2 As Integer
                    temp2 = DirectCast(sender, TextBox).SelectionStart
                    DirectCast(sender, TextBox).Text = DirectCast(sender, TextBox).Text.Insert(temp2, ",")
                    DirectCast(sender, TextBox).SelectionStart = temp2 + 1
                End If
            End If
            ' The mirror case: with a period separator, the comma key inserts a period.
            If (e.Key = Key.OemComma) Then
                If (Globalization.CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator = ".") Then
                    Dim temp1 As Key = e.Key
                    e.Handled = True
                    Dim temp2 As Integer
                    temp2 = DirectCast(sender, TextBox).SelectionStart
                    DirectCast(sender, TextBox).Text = DirectCast(sender, TextBox).Text.Insert(temp2, ".")
                    DirectCast(sender, TextBox).SelectionStart = temp2 + 1
                End If
            End If
        End If

    End Sub


    Private Sub TextBox1_GotFocus(sender As Object, e As RoutedEventArgs) Handles TextBox1.GotFocus
        ' Saved before SelectAll so that KeyDownSub has the pre-edit value to fall back on.
        preText = TextBox1.Text
        DirectCast(sender, TextBox).SelectAll()
    End Sub


    Private Sub PowerTextBox_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Gives the inner box keyboard focus on load. Its GotFocus handler then selects all of the
        ' text.
        Keyboard.Focus(TextBox1)
        TextBox1.Focus()

    End Sub

    Private Sub KeyDownSub(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        Try
            ' Runs only in numeric mode. Or and And both evaluate every operand.
            If (e.Key = Key.Return Or e.Key = Key.Tab) And (isNumericContent) Then

                ' A leading separator gets its separators unified to the culture's own and a zero
                ' in front. For example, ".5" with a comma culture becomes "0,5".
                If TextBox1.Text.StartsWith(".") Or TextBox1.Text.StartsWith(",") Then
                    If (Globalization.CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator = ",") Then
                        TextBox1.Text = TextBox1.Text.Replace(".", ",")
                    Else
                        TextBox1.Text = TextBox1.Text.Replace(",", ".")
                    End If
                    TextBox1.Text = "0" & TextBox1.Text
                End If

                ' Mixed inch value, with the slash after the space. For example, "1 3/4" splits
                ' into a="1", num="3", den="4", so d=0.75. Because a+d adds a numeric string to a
                ' Double, it gives 1.75, which is then formatted. If num or den is not numeric, d
                ' stays 0 and only a is formatted.
                If UM.ToUpper = "INCH" And isNumericContent Then
                    If TextBox1.Text.Contains(" ") And TextBox1.Text.IndexOf("/") > TextBox1.Text.IndexOf(" ") Then
                        Dim index As Integer = TextBox1.Text.IndexOf(" ")
                        Dim a As String = TextBox1.Text.Substring(0, index)
                        Dim restOfString As String = TextBox1.Text.Substring(index + 1)
                        Dim indexSlash As Integer = restOfString.IndexOf("/")
                        Dim num As String = restOfString.Substring(0, indexSlash)
                        Dim den As String = restOfString.Substring(indexSlash + 1)
                        Dim d As Double

                        If IsNumeric(den) And IsNumeric(num) Then
                            d = num / den
                        End If

                        If IsNumeric(a) Then
                            TextBox1.Text = Format(a + d, FormatSt)
                        Else
                            TextBox1.Text = Format(d, FormatSt)
                        End If

                    End If

                    ' If inch text still does not parse after conversion, the snapshot from
                    ' GotFocus is restored. Non-inch units have no such fallback.
                    If Not (IsNumeric(TextBox1.Text)) And isNumericContent Then
                        TextBox1.Text = preText
                    End If
                End If

                ' Plain fraction with no space. For example, "3/8" gives 0.375. If either side is
                ' not numeric, d stays 0, so the box shows zero formatted with FormatSt.
                If TextBox1.Text.Contains("/") And Not TextBox1.Text.Contains(" ") Then
                    Dim S As String = TextBox1.Text
                    Dim index As Integer = S.IndexOf("/")
                    Dim num As String = S.Substring(0, index)
                    Dim den As String = S.Substring(index + 1)
                    Dim d As Double

                    If IsNumeric(den) And IsNumeric(num) Then
                        d = num / den
                    End If

                    TextBox1.Text = Format(d, FormatSt)

                End If
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' This tabStopInternal reads TextBox1, not the UserControl. Swallowing the first click
    ''' keeps the GotFocus SelectAll from being undone by caret placement.
    ''' </summary>
    Private Sub TextBox1_PreviewMouseLeftButtonDown(ByVal sender As Object, _
                                            ByVal e As System.Windows.Input.MouseButtonEventArgs) _
                        Handles TextBox1.PreviewMouseLeftButtonDown
        ' The check reads the IsTabStop of the inner TextBox, so setting tabStopInternal to False
        ' lets every click place the caret directly.
        If tabStopInternal Then
            Dim clickedControl As TextBox = DirectCast(sender, TextBox)
            If clickedControl IsNot Nothing Then
                If Not clickedControl.IsKeyboardFocusWithin Then
                    e.Handled = True
                    clickedControl.Focus()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Proxies TabIndex of the inner box. On failure the getter returns Nothing, which becomes 0
    ''' for an Integer.
    ''' </summary>
    Public Property tabIndexInternal As Integer
        Set(value As Integer)
            Try
                TextBox1.TabIndex = value
            Catch ex As Exception
            End Try
        End Set
        Get

            Try
                Return TextBox1.TabIndex
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Proxies IsTabStop of the inner box. A failing getter returns Nothing, which becomes False
    ''' for a Boolean.
    ''' </summary>
    Public Property tabStopInternal As Boolean
        Set(value As Boolean)
            Try
                TextBox1.IsTabStop = value
            Catch ex As Exception
            End Try
        End Set
        Get
            Try
                Return TextBox1.IsTabStop
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Lets a host move focus into the inner box, both logically and for the keyboard.
    ''' </summary>
    Public Sub internalFocus()
        TextBox1.Focus()
        Keyboard.Focus(TextBox1)
    End Sub

    ''' <summary>
    ''' Same fraction conversion as KeyDownSub, without the leading-separator fix and without the
    ''' preText fallback.
    ''' </summary>
    Sub LostFocusSub(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
        Try
            If UM.ToUpper = "INCH" And isNumericContent Then
                ' Unlike the Enter path, the slash may come before the space. Then indexSlash is
                ' -1, Substring throws, the Catch swallows it, and the text is left unchanged.
                If TextBox1.Text.Contains(" ") And TextBox1.Text.Contains("/") Then
                    Dim index As Integer = TextBox1.Text.IndexOf(" ")
                    Dim a As String = TextBox1.Text.Substring(0, index)
                    Dim restOfString As String = TextBox1.Text.Substring(index + 1)
                    Dim indexSlash As Integer = restOfString.IndexOf("/")
                    Dim num As String = restOfString.Substring(0, indexSlash)
                    Dim den As String = restOfString.Substring(indexSlash + 1)
                    Dim d As Double

                    If IsNumeric(den) And IsNumeric(num) Then
                        d = num / den
                    End If

                    If IsNumeric(a) Then
                        TextBox1.Text = Format(a + d, FormatSt)
                    Else
                        TextBox1.Text = Format(d, FormatSt)
                    End If
                    
                End If
            End If

            ' Runs even when the inch branch did nothing. Non-numeric parts leave d at 0, as they
            ' do in KeyDownSub.
            If TextBox1.Text.Contains("/") And Not TextBox1.Text.Contains(" ") And isNumericContent Then
                Dim S As String = TextBox1.Text
                Dim index As Integer = S.IndexOf("/")
                Dim num As String = S.Substring(0, index)
                Dim den As String = S.Substring(index + 1)
                Dim d As Double

                If IsNumeric(den) And IsNumeric(num) Then
                    d = num / den
                End If

                TextBox1.Text = Format(d, FormatSt)

            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub TextBox1_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles TextBox1.KeyUp
        ' EnterOnKeyUp is set per instance and AutoEnter is Shared, so both must be on.
        If EnterOnKeyUp = True And AutoEnter = True Then
            ' a and b test whether the key's numeric code lies in one of two fixed ranges.
            ' Together with the check that the last character is numeric, this decides whether the
            ' keystroke raises an Enter.
            Dim a As Boolean = CInt(e.Key) >= 34 And CInt(e.Key) <= 43
            Dim b As Boolean = CInt(e.Key) >= 74 And CInt(e.Key) <= 83
            If (a Or b) And IsNumeric(Right(TextBox1.Text, 1)) Then
                Dim myString As String = TextBox1.Text
                ' Raises a synthetic Enter KeyDown on this control. KeyDownSub and any host
                ' listeners run as if Enter had been pressed.
                Me.RaiseEvent(New System.Windows.Input.KeyEventArgs(Keyboard.PrimaryDevice, PresentationSource.FromVisual(Me), 0, Key.Enter) With {.RoutedEvent = Keyboard.KeyDownEvent})
                ' Puts back the text from before the Enter, so conversions made by the KeyDown
                ' handlers do not change what the user is typing. The caret then moves to the end
                ' so that typing can continue.
                TextBox1.Text = myString
                TextBox1.SelectionLength = 0
                TextBox1.SelectionStart = TextBox1.Text.Length
            End If
        End If
    End Sub

End Class


''' <summary>
''' Holds the one setting that CaricaTema reads from the settings XML.
''' </summary>
Public Class Theme

    Public Property ColorTheme As String

    Public Sub New(ByRef path As String)
        Dim ds As New DataSet
        Dim settings As New XmlReaderSettings()
        ' Ignores the DTD and clears the resolver, so the reader fetches no external entities
        ' while it loads the file.
        settings.DtdProcessing = DtdProcessing.Ignore
        settings.XmlResolver = Nothing
        Using reader As XmlReader = XmlReader.Create(path, settings)
            ds.ReadXml(reader)
        End Using
        ' Takes ColorTheme from the first row of the "Settings" table. A missing table, row or
        ' column throws back to the caller.
        Me.ColorTheme = ds.Tables("Settings").Rows(0)("ColorTheme")
    End Sub

End Class
