' Implements a WPF numeric spin box: a TextBox with two buttons that change its value, checked
' against a minimum and a maximum, and that also accepts inch fractions and simple + or -
' expressions. Input arrives by typing, arrow keys and the buttons. Enter or Tab, or a synthetic
' Enter raised from KeyUp, runs KeyDownSub, which normalizes, evaluates and validates the text,
' then either commits it into prevText or reverts to it. GotFocus takes the prevText snapshot, so
' the box must gain focus before an edit can be reverted. The Shared fields are common to every
' instance; bounds and step belong to each instance.
Imports System.Globalization
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' All editing goes through TextBox1, whose text is the control's value. The constructor applies a
''' colour theme before it sets the numeric defaults.
''' </summary>
Public Class UserControl1

    ''' <summary>
    ''' Shared by every instance. Key handlers compare it, ignoring case, with "INCH" to turn on
    ''' fraction parsing. If it is Nothing, ToUpper throws, and the surrounding Try ends that
    ''' handler's processing.
    ''' </summary>
    Public Shared UM As String
    ''' <summary>
    ''' Shared step used by the buttons and arrow keys while UseIncrementOfUM is True, in place of
    ''' the per-instance Incr.
    ''' </summary>
    Public Shared UMIncrement As Double
    ''' <summary>
    ''' Shared format string passed to Format for every value computed from fractions or
    ''' expressions.
    ''' </summary>
    Public Shared FormatSt As String
    ''' <summary>
    ''' Shared switch. KeyUp auto-commits only when this and the instance's EnterOnKeyUp are both
    ''' True.
    ''' </summary>
    Public Shared AutoEnter As Boolean

    ''' <summary>
    ''' Per-instance step used when UseIncrementOfUM is False. It defaults to 1 and is exposed as
    ''' StepValue, Step and Increment.
    ''' </summary>
    Dim Incr As Double
    ''' <summary>
    ''' Upper bound. Buttons skip a change that would pass it, arrow keys clamp to it, and Enter/Tab
    ''' reverts a value above it.
    ''' </summary>
    Dim Max As Double
    Dim Min As Double
    ''' <summary>
    ''' Last accepted text. GotFocus sets it, and KeyDownSub updates it after a valid commit. Every
    ''' rejected edit is restored from it.
    ''' </summary>
    Dim prevText As String
    Dim IsNumericContent As Boolean
    Dim UseIncrementOfUM As Boolean
    Dim IsReadOnlyContent As Boolean

    ''' <summary>
    ''' Scans backwards from the last character to the last backslash and returns the text before
    ''' it, with no trailing separator. For example, "C:\a\b.dll" gives "C:\a". A location with no
    ''' backslash makes Substring throw, and the constructor's Try absorbs that.
    ''' </summary>
    Private Function GetAppPath() As String
        Dim loc As String = Assembly.GetExecutingAssembly().Location
        Dim count As Integer = loc.Length - 1

        While loc.Substring(count, 1) <> "\"
            count -= 1
        End While
        loc = loc.Substring(0, count)

        GetAppPath = loc
    End Function

    Public Sub New()
        'This call is required by the designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Try
            ' A missing or unreadable settings file must not stop the control from being built.
            ' Any failure here is swallowed, and the XAML-defined look stays.
            CaricaTema()
        Catch ex As Exception

        End Try

        Incr = 1
        Max = 10000000
        Min = -10000000
        ' Numeric mode and the shared increment are on by default. Callers must set
        ' UseIncrementOfUMProperty to False for StepValue to take effect.
        IsNumericProperty = True
        UseIncrementOfUM = True
        IsReadOnlyContent = False
        tabStopInternal = True
    End Sub

    Private Sub CaricaTema()
        ' Settings are read from a settings folder next to the executing assembly, using the path
        ' built by GetAppPath.
        Dim Filename As String = GetAppPath() & "\settings\settings.xml"

        Dim mytheme As New Theme(Filename)
        With mytheme

            ' Each recognised theme name, matched ignoring case, replaces every merged dictionary
            ' with one XAML dictionary and recolours both buttons. An unrecognised name leaves
            ' resources and colours unchanged.
            Select Case .ColorTheme.ToUpper
                Case "GREEN"

                    Me.Resources.MergedDictionaries.Clear()
                    Dim uri As New Uri("./DiscoveryGreen.Xaml", UriKind.RelativeOrAbsolute)
                    Dim resourceDictionary As New ResourceDictionary
                    resourceDictionary.Source = uri
                    Me.Resources.MergedDictionaries.Add(resourceDictionary)
                    Button1.Foreground = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
                    Button2.Foreground = New SolidColorBrush(Hex2RGB("#FFB0C81D"))

                Case "RED"

                    Me.Resources.MergedDictionaries.Clear()
                    Dim uri As New Uri("./DiscoveryRed.Xaml", UriKind.RelativeOrAbsolute)
                    Dim resourceDictionary As New ResourceDictionary
                    resourceDictionary.Source = uri
                    Me.Resources.MergedDictionaries.Add(resourceDictionary)
                    Button1.Foreground = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
                    Button2.Foreground = New SolidColorBrush(Hex2RGB("#FFFF5E00"))

                Case "WHITE"

                    Me.Resources.MergedDictionaries.Clear()
                    Dim uri As New Uri("./DiscoveryWhite.Xaml", UriKind.RelativeOrAbsolute)
                    Dim resourceDictionary As New ResourceDictionary
                    resourceDictionary.Source = uri
                    Me.Resources.MergedDictionaries.Add(resourceDictionary)
                    Button1.Foreground = New SolidColorBrush(Colors.White)
                    Button2.Foreground = New SolidColorBrush(Colors.White)

                Case "BLUE"

                    Me.Resources.MergedDictionaries.Clear()
                    Dim uri As New Uri("./DiscoveryBlue.Xaml", UriKind.RelativeOrAbsolute)
                    Dim resourceDictionary As New ResourceDictionary
                    resourceDictionary.Source = uri
                    Me.Resources.MergedDictionaries.Add(resourceDictionary)
                    Button1.Foreground = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
                    Button2.Foreground = New SolidColorBrush(Hex2RGB("#FF00ADFF"))

                Case "YELLOW"

                    Me.Resources.MergedDictionaries.Clear()
                    Dim uri As New Uri("./DiscoveryYellow.Xaml", UriKind.RelativeOrAbsolute)
                    Dim resourceDictionary As New ResourceDictionary
                    resourceDictionary.Source = uri
                    Me.Resources.MergedDictionaries.Add(resourceDictionary)
                    Button1.Foreground = New SolidColorBrush(Hex2RGB("#FFE0B509"))
                    Button2.Foreground = New SolidColorBrush(Hex2RGB("#FFE0B509"))
            End Select
        End With

    End Sub

    ''' <summary>
    ''' ColorConverter parses the "#AARRGGBB" string. The Object result is converted implicitly to a
    ''' Color.
    ''' </summary>
    Private Function Hex2RGB(ByVal hex As String) As System.Windows.Media.Color
        Dim conv As New ColorConverter
        Return conv.ConvertFrom(hex)
    End Function

    ''' <summary>
    ''' Increase button. It first moves focus into the box so that GotFocus snapshots prevText.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        If Not TextBox1.IsFocused Then
            TextBox1.Focus()
        End If

        ' An increase that would exceed Max is skipped, not clamped. For example, with text
        ' 9999999.5, step 1 and Max 10000000, the text stays unchanged. Non-numeric text is reset
        ' to 1.
        If UseIncrementOfUM Then
            If IsNumeric(TextBox1.Text) Then
                If CDbl(TextBox1.Text) + UMIncrement <= Max Then
                    TextBox1.Text = CDbl(TextBox1.Text) + UMIncrement
                End If
            Else
                TextBox1.Text = 1
            End If
        Else
            If IsNumeric(TextBox1.Text) Then
                If CDbl(TextBox1.Text) + Incr <= Max Then
                    TextBox1.Text = CDbl(TextBox1.Text) + Incr
                End If
            Else
                TextBox1.Text = 1
            End If
        End If

        ' Raised after every press, whether or not the value changed, so listeners higher in the
        ' tree can react through the bubbling ButtonClick event.
        Me.RaiseEvent(New RoutedEventArgs(UserControl1.ButtonClickEvent))
    End Sub

    ''' <summary>
    ''' Decrease button. Unlike Button1 it does not move focus into the box. A decrease below Min is
    ''' skipped, and non-numeric text also becomes 1.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles Button2.Click

        If UseIncrementOfUM Then
            If IsNumeric(TextBox1.Text) Then
                If CDbl(TextBox1.Text) - UMIncrement >= Min Then
                    TextBox1.Text = CDbl(TextBox1.Text) - UMIncrement
                End If
            Else
                TextBox1.Text = 1
            End If
        Else
            If IsNumeric(TextBox1.Text) Then
                If CDbl(TextBox1.Text) - Incr >= Min Then
                    TextBox1.Text = CDbl(TextBox1.Text) - Incr
                End If
            Else
                TextBox1.Text = 1
            End If
        End If

        Me.RaiseEvent(New RoutedEventArgs(UserControl1.ButtonClickEvent))
    End Sub

    ''' <summary>
    ''' Keeps the backing field and the inner TextBox's IsReadOnly in step. Setting only one of them
    ''' would let them diverge.
    ''' </summary>
    Public Property IsReadOnlyProperty() As Boolean
        Get
            Return IsReadOnlyContent
        End Get
        Set(ByVal value As Boolean)
            IsReadOnlyContent = value
            TextBox1.IsReadOnly = value
        End Set
    End Property

    ''' <summary>
    ''' True selects the shared UMIncrement, and False selects this instance's StepValue, for both
    ''' buttons and arrow keys.
    ''' </summary>
    Public Property UseIncrementOfUMProperty() As Boolean
        Get
            Return UseIncrementOfUM
        End Get
        Set(ByVal value As Boolean)
            UseIncrementOfUM = value
        End Set
    End Property

    ''' <summary>
    ''' When False, KeyDownSub skips normalization, parsing and range checks, and the arrow keys
    ''' stop stepping.
    ''' </summary>
    Public Property IsNumericProperty() As Boolean
        Get
            Return IsNumericContent
        End Get
        Set(ByVal value As Boolean)
            IsNumericContent = value
        End Set
    End Property

    ''' <summary>
    ''' No check links MaxValue and MinValue, so callers must keep Min not greater than Max for any
    ''' value to be accepted.
    ''' </summary>
    Public Property MaxValue() As Double
        Get
            Return Max
        End Get
        Set(ByVal value As Double)
            Max = value
        End Set
    End Property

    Public Property MinValue() As Double
        Get
            Return Min
        End Get
        Set(ByVal value As Double)
            Min = value
        End Set
    End Property

    Public Property StepValue() As Double
        Get
            Return Incr
        End Get
        Set(ByVal value As Double)
            Incr = value
        End Set
    End Property

    ''' <summary>
    ''' The names that the views of other parts set in XAML for the same values.
    ''' </summary>
    Public Property Value() As String
        Get
            ' Reads the inner TextBox directly, so it returns whatever is typed, committed or not.
            Return Text
        End Get
        Set(ByVal v As String)
            Text = v
        End Set
    End Property

    ''' <summary>
    ''' Aliases for MinValue, MaxValue and StepValue. Step and Increment both write the same Incr
    ''' field.
    ''' </summary>
    Public Property Minimum() As Double
        Get
            Return MinValue
        End Get
        Set(ByVal v As Double)
            MinValue = v
        End Set
    End Property

    Public Property Maximum() As Double
        Get
            Return MaxValue
        End Get
        Set(ByVal v As Double)
            MaxValue = v
        End Set
    End Property

    Public Property [Step]() As Double
        Get
            Return StepValue
        End Get
        Set(ByVal v As Double)
            StepValue = v
        End Set
    End Property

    Public Property Increment() As Double
        Get
            Return StepValue
        End Get
        Set(ByVal v As Double)
            StepValue = v
        End Set
    End Property

    ''' <summary>
    ''' Alias of IsReadOnlyProperty, so it also updates the inner TextBox.
    ''' </summary>
    Public Property IsReadOnly() As Boolean
        Get
            Return IsReadOnlyProperty
        End Get
        Set(ByVal v As Boolean)
            IsReadOnlyProperty = v
        End Set
    End Property
    Public Property Text() As String
        Get
            Return TextBox1.Text
        End Get
        Set(ByVal value As String)
            TextBox1.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Instance-level access to the Shared UM field. Setting it through one control changes it for
    ''' all controls.
    ''' </summary>
    Public Property UMValue() As String
        Get
            Return UM
        End Get
        Set(ByVal value As String)
            UM = value
        End Set
    End Property


    ''' <summary>
    ''' Bound to the control's own KeyDown, so it receives keys bubbling up from TextBox1 as well as
    ''' the synthetic Enter raised from KeyUp. The stages run in order: separator fix, inch
    ''' fractions, + or - arithmetic, then validation. Each stage works on the previous stage's
    ''' text.
    ''' </summary>
    Private Sub KeyDownSub(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            If (e.Key = Key.Enter Or e.Key = Key.Tab) And IsNumericContent Then
                ' A leading separator is changed to the culture's decimal separator and prefixed
                ' with zero. For example, ".5" in a comma culture becomes "0,5".
                If TextBox1.Text.StartsWith(".") Or TextBox1.Text.StartsWith(",") Then
                    If CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator = "," Then
                        TextBox1.Text = TextBox1.Text.Replace(".", ",")
                    Else
                        TextBox1.Text = TextBox1.Text.Replace(",", ".")
                    End If
                    TextBox1.Text = "0" + TextBox1.Text
                End If

                If UM.ToUpper = "INCH" And IsNumericContent Then
                    ' Mixed number: the slash must follow the first space. For example, "1 3/4"
                    ' splits into "1" and "3/4", giving 1 + 0.75 = 1.75, then formatted with
                    ' FormatSt. A non-numeric numerator or denominator leaves d at 0.
                    If TextBox1.Text.Contains(" ") And TextBox1.Text.IndexOf("/") > TextBox1.Text.IndexOf(" ") Then
                        Dim index As Integer = TextBox1.Text.IndexOf(" ")
                        Dim wholeNum As String = TextBox1.Text.Substring(0, index)

                        'convert other part, if any (if index + 1 = textbox.length, then Substring automatically returns
                        '"" and doesn't crash)
                        Dim fractionString As String = TextBox1.Text.Substring(index + 1)
                        Dim slashIndex As Integer = fractionString.IndexOf("/")
                        Dim numerator As String = fractionString.Substring(0, slashIndex)
                        Dim denominator As String = fractionString.Substring(slashIndex + 1)
                        Dim d As Double

                        If (IsNumeric(denominator) And IsNumeric(numerator)) Then
                            d = CDbl(numerator) / CDbl(denominator)
                        End If

                        If IsNumeric(wholeNum) Then
                            TextBox1.Text = Format(CDbl(wholeNum) + d, FormatSt)
                        Else
                            TextBox1.Text = Format(d, FormatSt)
                        End If
                    End If

                    ' Plain fraction with no space. For example, "3/8" gives 0.375. This runs
                    ' after the mixed-number step, whose result has no slash.
                    If TextBox1.Text.Contains("/") And (Not TextBox1.Text.Contains(" ")) Then
                        Dim index As Integer = TextBox1.Text.IndexOf("/")
                        Dim numerator As String = TextBox1.Text.Substring(0, index)
                        Dim denominator As String = TextBox1.Text.Substring(index + 1)
                        Dim d As Double

                        If (IsNumeric(denominator) And IsNumeric(numerator)) Then
                            d = CDbl(numerator) / CDbl(denominator)
                        End If
                        TextBox1.Text = Format(d, FormatSt)
                    End If
                End If

                Try
                    If IsNumericContent Then
                        ' Spaces are removed, then the text is split at the first "+". For
                        ' example, "2 + 3" becomes "2+3", giving 5. A second operand starting with
                        ' a separator gets a leading zero.
                        If TextBox1.Text.Contains("+") Then
                            Dim toSplit As String = TextBox1.Text.Replace(" ", "")

                            Dim index As Integer = toSplit.IndexOf("+")
                            Dim numeroUno As String = toSplit.Substring(0, index)
                            Dim numeroDue As String = toSplit.Substring(index + 1)

                            If (numeroDue.Trim.StartsWith(".") Or numeroDue.Trim.StartsWith(",")) Then
                                numeroDue = "0" + numeroDue.Trim.TrimStart
                            End If

                            If IsNumeric(numeroUno) Then
                                TextBox1.Text = Format(CDbl(numeroUno) + CDbl(numeroDue), FormatSt)
                            Else
                                TextBox1.Text = Format(numeroDue, FormatSt)
                            End If
                        End If

                        ' The LastIndexOf > 0 test ignores a lone leading minus sign. It splits at
                        ' the last "-", so "-2-3" gives -2 and 3, resulting in -5. This runs after
                        ' the "+" step, on its output.
                        If TextBox1.Text.Contains("-") And TextBox1.Text.LastIndexOf("-") > 0 Then
                            Dim toSplit As String = TextBox1.Text.Replace(" ", "")

                            Dim index As Integer = toSplit.LastIndexOf("-")
                            Dim numeroUno As String = toSplit.Substring(0, index)
                            Dim numeroDue As String = toSplit.Substring(index + 1)

                            If (numeroDue.Trim.StartsWith(".") Or numeroDue.Trim.StartsWith(",")) Then
                                numeroDue = "0" + numeroDue.Trim.TrimStart
                            End If

                            If IsNumeric(numeroUno) Then
                                TextBox1.Text = Format(CDbl(numeroUno) - CDbl(numeroDue), FormatSt)
                            Else
                                TextBox1.Text = Format(numeroDue, FormatSt)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Any parse failure in the arithmetic restores the last accepted text, not a
                    ' partial result.
                    TextBox1.Text = prevText
                End Try

                ' After evaluation, non-numeric or out-of-range text is reverted. Only text that
                ' passes both checks becomes the new prevText. For example, 12 with Max 10
                ' reverts.
                Dim accepted As Boolean = True
                If (Not IsNumeric(TextBox1.Text)) And IsNumericContent Then
                    TextBox1.Text = prevText
                    accepted = False
                End If

                If IsNumericContent Then
                    If CDbl(TextBox1.Text) > MaxValue Or CDbl(TextBox1.Text) < MinValue Then
                        TextBox1.Text = prevText
                        accepted = False
                    End If
                End If

                If accepted Then
                    prevText = TextBox1.Text
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' On the first click into an unfocused box, the click is consumed so that no caret is placed.
    ''' The box is then focused explicitly, and GotFocus selects all the text. Later clicks behave
    ''' normally.
    ''' </summary>
    Private Sub TextBox1_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles TextBox1.PreviewMouseLeftButtonDown
        ' Select the text in a TextBox when it receives focus.
        Dim tb As TextBox = CType(sender, TextBox)
        If Not (tb Is Nothing) Then
            If Not tb.IsKeyboardFocusWithin Then
                ' Give keyboard focus to the TextBox.
                e.Handled = True
                tb.Focus()
            End If
        End If
    End Sub

    Private Sub TextBox1_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.PreviewKeyDown
        ' Swapping the separator is skipped when the whole text is selected, which includes an
        ' empty box. In that case the key goes to the TextBox unchanged.
        If (DirectCast(sender, TextBox)).SelectedText <> (DirectCast(sender, TextBox)).Text Then

            ' The period and numpad-decimal keys insert "," when the current UI culture uses a
            ' comma. Marking the event handled stops the original character, and the caret is
            ' moved past the inserted one. A partial selection is not removed.
            If e.Key = Key.OemPeriod Then
                If CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator = "," Then
                    Dim key1 As Key = e.Key
                    Dim selectionStart As Integer
                    e.Handled = True
                    selectionStart = DirectCast(sender, TextBox).SelectionStart
                    DirectCast(sender, TextBox).Text = DirectCast(sender, TextBox).Text.Insert(selectionStart, ",")
                    DirectCast(sender, TextBox).SelectionStart = selectionStart + 1
                End If
            End If
            If e.Key = Key.Decimal Then
                If CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator = "," Then
                    Dim key1 As Key = e.Key
                    Dim selectionStart As Integer
                    e.Handled = True
                    selectionStart = DirectCast(sender, TextBox).SelectionStart
                    DirectCast(sender, TextBox).Text = DirectCast(sender, TextBox).Text.Insert(selectionStart, ",")
                    DirectCast(sender, TextBox).SelectionStart = selectionStart + 1
                End If
            End If
            ' The reverse mapping: in a period culture, the comma key inserts ".".
            If e.Key = Key.OemComma Then
                If CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator = "." Then
                    Dim key1 As Key = e.Key
                    Dim selectionStart As Integer
                    e.Handled = True
                    selectionStart = DirectCast(sender, TextBox).SelectionStart
                    DirectCast(sender, TextBox).Text = DirectCast(sender, TextBox).Text.Insert(selectionStart, ".")
                    DirectCast(sender, TextBox).SelectionStart = selectionStart + 1
                End If
            End If

        End If

        ' Arrow keys step only when the current text is numeric. Up and Down move one step, Left
        ' and Right move two. Unlike the buttons, a move past a bound clamps to it. For example, 9
        ' with step 1, Max 10 and Right gives 10.
        If IsNumericContent And IsNumeric(TextBox1.Text) Then
            If UseIncrementOfUM Then
                ' VERSION WITH INCR in base alle unita di misura

                If e.Key = Key.Up Then
                    ' If the user presses the Up Arrow... 
                    If CDbl(TextBox1.Text) + UMIncrement <= Max Then
                        TextBox1.Text = CDbl(TextBox1.Text) + UMIncrement
                    Else
                        TextBox1.Text = Max
                    End If
                End If

                If e.Key = Key.Down Then
                    ' If the user presses the Down Arrow... 
                    If CDbl(TextBox1.Text) - UMIncrement >= Min Then
                        TextBox1.Text = CDbl(TextBox1.Text) - UMIncrement
                    Else
                        TextBox1.Text = Min
                    End If
                End If
                If e.Key = Key.Left Then
                    ' If the user presses the Left Arrow... 
                    If CDbl(TextBox1.Text) - 2 * UMIncrement >= Min Then
                        TextBox1.Text = CDbl(TextBox1.Text) - UMIncrement * 2
                    Else
                        TextBox1.Text = Min
                    End If
                End If

                If e.Key = Key.Right Then
                    ' If the user presses the Right Arrow... 
                    If CDbl(TextBox1.Text) + 2 * UMIncrement <= Max Then
                        TextBox1.Text = CDbl(TextBox1.Text) + UMIncrement * 2
                    Else
                        TextBox1.Text = Max
                    End If
                End If
            Else
                ' VERSION WITH ESPLICITELLY SET INCREMENT

                If e.Key = Key.Up Then
                    ' If the user presses the Up Arrow... 
                    If CDbl(TextBox1.Text) + StepValue <= Max Then
                        TextBox1.Text = CDbl(TextBox1.Text) + StepValue
                    Else
                        TextBox1.Text = Max
                    End If
                End If

                If e.Key = Key.Down Then
                    ' If the user presses the Down Arrow... 
                    If CDbl(TextBox1.Text) - StepValue >= Min Then
                        TextBox1.Text = CDbl(TextBox1.Text) - StepValue
                    Else
                        TextBox1.Text = Min
                    End If
                End If
                If e.Key = Key.Left Then
                    ' If the user presses the Left Arrow... 
                    If CDbl(TextBox1.Text) - 2 * StepValue >= Min Then
                        TextBox1.Text = CDbl(TextBox1.Text) - StepValue * 2
                    Else
                        TextBox1.Text = Min
                    End If
                End If

                If e.Key = Key.Right Then
                    ' If the user presses the Right Arrow... 
                    If CDbl(TextBox1.Text) + 2 * StepValue <= Max Then
                        TextBox1.Text = CDbl(TextBox1.Text) + StepValue * 2
                    Else
                        TextBox1.Text = Max

                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Snapshots the text at focus time as the value to revert to, then selects everything so that
    ''' typing replaces it.
    ''' </summary>
    Private Sub TextBox1_GotFocus(sender As Object, e As RoutedEventArgs) Handles TextBox1.GotFocus
        prevText = TextBox1.Text
        DirectCast(sender, TextBox).SelectAll()
    End Sub

    ''' <summary>
    ''' Bubbling routed event with the standard handler signature. Both buttons raise it after
    ''' changing the text.
    ''' </summary>
    Public Shared ReadOnly ButtonClickEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ButtonClick", RoutingStrategy.Bubble, GetType(System.Windows.RoutedEventHandler), GetType(UserControl1))

    ' Provide CLR accessors for the event 
    Public Custom Event ButtonClick As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' The custom event wrapper stores handlers in the routed-event system, not in a
            ' delegate field.
            Me.AddHandler(UserControl1.ButtonClickEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(UserControl1.ButtonClickEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Forwards to the inner TextBox so that tab order applies to the editable part. Exceptions are
    ''' swallowed, and the getter returns 0 on failure.
    ''' </summary>
    Public Property tabIndexInternal() As Integer
        Get
            Try
                Return TextBox1.TabIndex
            Catch ex As Exception
                Return 0
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                TextBox1.TabIndex = Value
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same forwarding for IsTabStop, returning False on failure. The constructor sets it to True.
    ''' </summary>
    Public Property tabStopInternal() As Boolean
        Get
            Try
                Return TextBox1.IsTabStop
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                TextBox1.IsTabStop = Value
            Catch ex As Exception
            End Try
        End Set
    End Property

    Public Sub internalFocus()
        TextBox1.Focus()
    End Sub

    Public Sub SelectAll()
        TextBox1.SelectAll()
    End Sub

    ''' <summary>
    ''' LostFocus is a bubbling routed event, so this also runs when TextBox1 itself loses focus. It
    ''' acts only if the text changed since the GotFocus snapshot.
    ''' </summary>
    Public Sub LostFocusSub(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
        If TextBox1.Text <> prevText Then
            If IsNumericContent Then
                If TextBox1.Text.StartsWith(".") Or TextBox1.Text.StartsWith(",") Then
                    If CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator = "," Then
                        TextBox1.Text = TextBox1.Text.Replace(".", ",")
                    Else
                        TextBox1.Text = TextBox1.Text.Replace(",", ".")
                    End If

                    TextBox1.Text = "0" + TextBox1.Text

                End If
            End If

            Try
                ' Repeats KeyDownSub's separator and inch-fraction handling. It does not evaluate
                ' + or - expressions or check MinValue and MaxValue, and it never updates
                ' prevText.
                If UM.ToUpper = "INCH" And IsNumericContent Then
                    If TextBox1.Text.Contains(" ") And TextBox1.Text.IndexOf("/") > TextBox1.Text.IndexOf(" ") Then
                        Dim index As Integer = TextBox1.Text.IndexOf(" ")
                        Dim wholeNum As String = TextBox1.Text.Substring(0, index)

                        'convert other part, if any (if index + 1 = textbox.length, then Substring automatically returns
                        '"" and doesn't crash)
                        Dim fractionString As String = TextBox1.Text.Substring(index + 1)
                        Dim slashIndex As Integer = fractionString.IndexOf("/")
                        Dim numerator As String = fractionString.Substring(0, slashIndex)
                        Dim denominator As String = fractionString.Substring(slashIndex + 1)
                        Dim d As Double

                        If (IsNumeric(denominator) And IsNumeric(numerator)) Then
                            d = CDbl(numerator) / CDbl(denominator)
                        End If

                        If IsNumeric(wholeNum) Then
                            TextBox1.Text = Format(CDbl(wholeNum) + d, FormatSt)
                        Else
                            TextBox1.Text = Format(d, FormatSt)
                        End If
                    End If

                    If TextBox1.Text.Contains("/") And (Not TextBox1.Text.Contains(" ")) Then
                        Dim index As Integer = TextBox1.Text.IndexOf("/")
                        Dim numerator As String = TextBox1.Text.Substring(0, index)
                        Dim denominator As String = TextBox1.Text.Substring(index + 1)
                        Dim d As Double

                        If (IsNumeric(denominator) And IsNumeric(numerator)) Then
                            d = CDbl(numerator) / CDbl(denominator)
                        End If

                        TextBox1.Text = Format(d, FormatSt)
                    End If
                End If

                ' Only non-numeric text is reverted here, so a numeric value outside the bounds
                ' can remain after focus leaves.
                If (Not IsNumeric(TextBox1.Text)) And IsNumericContent Then
                    TextBox1.Text = prevText
                End If

            Catch ex As Exception

            End Try
        End If
    End Sub


    ''' <summary>
    ''' Auto-commit while typing. It needs both the instance's EnterOnKeyUp and the shared
    ''' AutoEnter.
    ''' </summary>
    Private Sub TextBox1_KeyUp(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyUp
        If EnterOnKeyUp And AutoEnter Then
            Dim zeroNine As Boolean, oneNine As Boolean
            ' Ranges of the WPF Key enum: the top-row digits D0 to D9 and the numeric keypad
            ' digits NumPad0 to NumPad9.
            zeroNine = e.Key >= 34 And e.Key <= 43
            oneNine = e.Key >= 74 And e.Key <= 83

            If (zeroNine Or oneNine) Then
                If IsNumeric(Right(TextBox1.Text, 1)) Then
                    Dim sValue As String
                    sValue = TextBox1.Text
                    ' A synthetic Enter KeyDown is raised on the control itself, so KeyDownSub
                    ' validates and possibly commits the text into prevText. The typed text is
                    ' then restored and the caret is put at the end, so that reformatting does not
                    ' disturb continued typing.
                    Me.RaiseEvent(New KeyEventArgs(Keyboard.PrimaryDevice, PresentationSource.FromVisual(Me), 0, Key.Enter) With {.RoutedEvent = Keyboard.KeyDownEvent})
                    TextBox1.Text = sValue
                    TextBox1.SelectionLength = 0
                    TextBox1.SelectionStart = TextBox1.Text.Length
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Auto-property with its own storage, separate from the prevText field used for reverts.
    ''' </summary>
    Public Property PreviousText As String

    ''' <summary>
    ''' Instance switch paired with the shared AutoEnter to enable the digit-key auto-commit in
    ''' KeyUp.
    ''' </summary>
    Public Property EnterOnKeyUp As Boolean

End Class
