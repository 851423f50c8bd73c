' Shows a tabbed dialog of eleven template previews, each drawn on its own canvas, and records
' which one the user clicks. On load the window applies the language strings and turns the theme
' setting into a hex colour in colore. It then tints the group box captions and canvas backgrounds
' with that colour, builds one layout object per canvas and hands it to PassElement to draw. A
' left click on any canvas stores that canvas's code in TemplateScelto and closes the window, so
' the caller reads TemplateScelto once the dialog has returned. settacolore has to run before
' CaricaTema and the canvas setup, since both read colore.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports _0_WPFLibrary
Imports VStudioWDLL
Imports VStudioClass.EnumClass

Public Class SceltaTemplate
    ''' <summary>
    ''' Holds the code of the clicked preview, "S001" to "S011"; if the window is closed without a
    ''' click it keeps whatever value it had before, Nothing for a fresh instance.
    ''' </summary>
    Public TemplateScelto As String
    Public SoloCorner As Boolean
    ''' <summary>
    ''' Hex colour string chosen by settacolore from the theme setting and read by every brush
    ''' created in this class; a theme other than the five listed leaves it at this initial value.
    ''' </summary>
    Private colore As String = ""


    ''' <summary>
    ''' Runs on Loaded, after layout, so ActualWidth and ActualHeight of each canvas already hold
    ''' the rendered sizes that the previews are drawn at.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        'Imposta Lingua *****************************
        Call GeneraFileLingua(Me, Me.Title)
        Call ImpostaLingua(Me, Me.Title)
        'Imposta Lingua *****************************

        Call settacolore()
        ' CaricaTema and the canvas backgrounds below both read colore, so settacolore must be
        ' called before them.
        Call CaricaTema()
        'Simple 

        TemplateCanvas01.Background = New SolidColorBrush(Hex2RGB(colore))
        ' Pins the canvas's explicit Width and Height to its current rendered size, so later
        ' layout passes keep it at the size the preview was drawn for.
        TemplateCanvas01.Width = TemplateCanvas01.ActualWidth
        TemplateCanvas01.Height = TemplateCanvas01.ActualHeight
        ' These four lists are created once and the same objects are passed to all eleven
        ' PassElement calls; list, type and sens each hold two entries that are passed side by
        ' side at matching positions.
        Dim dbl As New List(Of Double) From {10}
        ' Each layout gets the canvas size less 20 on each axis; with an ActualWidth of 300 and an
        ' ActualHeight of 200 it receives 280 by 180. The trailing two arguments differ between
        ' templates and are passed exactly as written.
        Dim layout01 As New S001(TemplateCanvas01.ActualWidth - 20, TemplateCanvas01.ActualHeight - 20, 1, dbl, 10, 10)
        Dim list As New List(Of Short) From {1, 2}
        Dim type As New List(Of TypeOfCut) From {TypeOfCut.normalCut, TypeOfCut.normalCut}
        Dim sens As New List(Of String) From {"", ""}
        ' The PassElement instance exists only to draw the layout onto the canvas at its actual
        ' size; nothing keeps a reference to it after Draw returns.
        Call (New PassElement(layout01, list, type, sens, False, Nothing)).Draw(TemplateCanvas01, TemplateCanvas01.ActualWidth, TemplateCanvas01.ActualHeight, True)

        ' The same block repeats for every canvas; only the layout class, the height reduction and
        ' the trailing constructor values change.
        TemplateCanvas02.Background = New SolidColorBrush(Hex2RGB(colore))
        TemplateCanvas02.Width = TemplateCanvas02.ActualWidth
        TemplateCanvas02.Height = TemplateCanvas02.ActualHeight
        Dim layout02 As New S002(TemplateCanvas02.ActualWidth - 20, TemplateCanvas02.ActualHeight - 20, 1, dbl, 10, 10)
        Call (New PassElement(layout02, list, type, sens, False, Nothing)).Draw(TemplateCanvas02, TemplateCanvas02.ActualWidth, TemplateCanvas02.ActualHeight, True)

        TemplateCanvas03.Background = New SolidColorBrush(Hex2RGB(colore))
        TemplateCanvas03.Width = TemplateCanvas03.ActualWidth
        TemplateCanvas03.Height = TemplateCanvas03.ActualHeight
        Dim layout03 As New S003(TemplateCanvas03.ActualWidth - 20, TemplateCanvas03.ActualHeight - 20, 1, dbl, 10, 10)
        Call (New PassElement(layout03, list, type, sens, False, Nothing)).Draw(TemplateCanvas03, TemplateCanvas03.ActualWidth, TemplateCanvas03.ActualHeight, True)

        TemplateCanvas04.Background = New SolidColorBrush(Hex2RGB(colore))
        TemplateCanvas04.Width = TemplateCanvas04.ActualWidth
        TemplateCanvas04.Height = TemplateCanvas04.ActualHeight
        Dim layout04 As New S004(TemplateCanvas04.ActualWidth - 20, TemplateCanvas04.ActualHeight - 20, 1, dbl, 10, 55)
        Call (New PassElement(layout04, list, type, sens, False, Nothing)).Draw(TemplateCanvas04, TemplateCanvas04.ActualWidth, TemplateCanvas04.ActualHeight, True)

        TemplateCanvas05.Background = New SolidColorBrush(Hex2RGB(colore))
        TemplateCanvas05.Width = TemplateCanvas05.ActualWidth
        TemplateCanvas05.Height = TemplateCanvas05.ActualHeight
        ' Height is reduced by 25 here rather than 20, so a 200-high canvas gives this layout 175
        ' while the width still loses 20.
        Dim layout05 As New S005(TemplateCanvas05.ActualWidth - 20, TemplateCanvas05.ActualHeight - 25, 1, dbl, 10, 60)
        Call (New PassElement(layout05, list, type, sens, False, Nothing)).Draw(TemplateCanvas05, TemplateCanvas05.ActualWidth, TemplateCanvas05.ActualHeight, True)

        TemplateCanvas06.Background = New SolidColorBrush(Hex2RGB(colore))
        TemplateCanvas06.Width = TemplateCanvas06.ActualWidth
        TemplateCanvas06.Height = TemplateCanvas06.ActualHeight
        Dim layout06 As New S006(TemplateCanvas06.ActualWidth - 20, TemplateCanvas06.ActualHeight - 20, 1, dbl, 10, 55)
        Call (New PassElement(layout06, list, type, sens, False, Nothing)).Draw(TemplateCanvas06, TemplateCanvas06.ActualWidth, TemplateCanvas06.ActualHeight, True)

        TemplateCanvas07.Background = New SolidColorBrush(Hex2RGB(colore))
        TemplateCanvas07.Width = TemplateCanvas07.ActualWidth
        TemplateCanvas07.Height = TemplateCanvas07.ActualHeight
        Dim layout07 As New S007(TemplateCanvas07.ActualWidth - 20, TemplateCanvas07.ActualHeight - 20, 1, dbl, 10, 40)
        Call (New PassElement(layout07, list, type, sens, False, Nothing)).Draw(TemplateCanvas07, TemplateCanvas07.ActualWidth, TemplateCanvas07.ActualHeight, True)

        TemplateCanvas08.Background = New SolidColorBrush(Hex2RGB(colore))
        TemplateCanvas08.Width = TemplateCanvas08.ActualWidth
        TemplateCanvas08.Height = TemplateCanvas08.ActualHeight
        Dim layout08 = New S008(TemplateCanvas08.ActualWidth - 20, TemplateCanvas08.ActualHeight - 20, 1, dbl, 10, 10)
        Call (New PassElement(layout08, list, type, sens, False, Nothing)).Draw(TemplateCanvas08, TemplateCanvas08.ActualWidth, TemplateCanvas08.ActualHeight, True)

        TemplateCanvas09.Background = New SolidColorBrush(Hex2RGB(colore))
        TemplateCanvas09.Width = TemplateCanvas09.ActualWidth
        TemplateCanvas09.Height = TemplateCanvas09.ActualHeight
        Dim layout09 = New S009(TemplateCanvas09.ActualWidth - 20, TemplateCanvas09.ActualHeight - 20, 1, dbl, 10, 10)
        Call (New PassElement(layout09, list, type, sens, False, Nothing)).Draw(TemplateCanvas09, TemplateCanvas09.ActualWidth, TemplateCanvas09.ActualHeight, True)

        TemplateCanvas10.Background = New SolidColorBrush(Hex2RGB(colore))
        TemplateCanvas10.Width = TemplateCanvas10.ActualWidth
        TemplateCanvas10.Height = TemplateCanvas10.ActualHeight
        ' This template takes 40 off the height, so a 200-high canvas gives the layout 160 while
        ' the width still loses 20.
        Dim layout10 = New S010(TemplateCanvas10.ActualWidth - 20, TemplateCanvas10.ActualHeight - 40, 1, dbl, 10, 20)
        Call (New PassElement(layout10, list, type, sens, False, Nothing)).Draw(TemplateCanvas10, TemplateCanvas10.ActualWidth, TemplateCanvas10.ActualHeight, True)

        TemplateCanvas11.Background = New SolidColorBrush(Hex2RGB(colore))
        TemplateCanvas11.Width = TemplateCanvas11.ActualWidth
        TemplateCanvas11.Height = TemplateCanvas11.ActualHeight
        Dim layout11 = New S011(TemplateCanvas11.ActualWidth - 20, TemplateCanvas11.ActualHeight - 20, 1, dbl, 10, 10)
        Call (New PassElement(layout11, list, type, sens, False, Nothing)).Draw(TemplateCanvas11, TemplateCanvas11.ActualWidth, TemplateCanvas11.ActualHeight, True)

        'Imposta Lingua *****************************
        Call GeneraFileLingua(Me, Me.Title)
        Call ImpostaLingua(Me, Me.Title)
        'Imposta Lingua *****************************

        TabControl1.SelectedItem = TabControl1.Items(0)
    End Sub

    ''' <summary>
    ''' Each canvas has its own handler wired through Handles, so the order of these handlers in the
    ''' file has no effect. Setting Handled stops the bubbling MouseLeftButtonDown from reaching
    ''' parent elements before the window closes.
    ''' </summary>
    Private Sub TemplateCanvas02_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TemplateCanvas02.MouseLeftButtonDown
        Me.TemplateScelto = "S002"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Every click handler follows the same pattern: store the code, mark the event handled, then
    ''' close. The code is assigned before Close so it is already in place when the caller resumes.
    ''' </summary>
    Private Sub TemplateCanvas01_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TemplateCanvas01.MouseLeftButtonDown
        Me.TemplateScelto = "S001"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub TemplateCanvas03_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TemplateCanvas03.MouseLeftButtonDown
        Me.TemplateScelto = "S003"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub TemplateCanvas04_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TemplateCanvas04.MouseLeftButtonDown
        Me.TemplateScelto = "S004"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub TemplateCanvas05_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TemplateCanvas05.MouseLeftButtonDown
        Me.TemplateScelto = "S005"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub TemplateCanvas06_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TemplateCanvas06.MouseLeftButtonDown
        Me.TemplateScelto = "S006"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The stored string matches the number in the canvas name, so clicking TemplateCanvas07
    ''' reports "S007".
    ''' </summary>
    Private Sub TemplateCanvas07_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TemplateCanvas07.MouseLeftButtonDown
        Me.TemplateScelto = "S007"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub TemplateCanvas08_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TemplateCanvas08.MouseLeftButtonDown
        Me.TemplateScelto = "S008"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub TemplateCanvas09_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TemplateCanvas09.MouseLeftButtonDown
        Me.TemplateScelto = "S009"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub TemplateCanvas10_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TemplateCanvas10.MouseLeftButtonDown
        Me.TemplateScelto = "S010"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The eleventh preview reports "S011"; adding a template means adding a canvas, a drawing
    ''' block in Window_Loaded and a handler like this one.
    ''' </summary>
    Private Sub TemplateCanvas11_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TemplateCanvas11.MouseLeftButtonDown
        Me.TemplateScelto = "S011"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Maps the ColorTheme setting to an ARGB hex string. The setting is upper-cased before
    ''' comparison, so "red" and "Red" both match "RED". There is no Case Else, so an unmatched
    ''' theme leaves colore unchanged.
    ''' </summary>
    Private Sub settacolore()
        Select Case VStudioWDLL.LavorazioneShared.VSettings.ColorTheme.ToUpper
            Case "RED"
                colore = "#FFFF5E00"    'rosso mclaren
            Case "BLUE"
                colore = "#FF00ADFF"    'blu
            Case "GREEN"
                colore = "#FFB0C81D"    'verde predator
            Case "WHITE"
                colore = "#FFFFFFFF"    'bianco
            Case "YELLOW"
                colore = "#FFE0B509"    'giallo
        End Select
    End Sub

    ''' <summary>
    ''' Applies colore to the caption text of the 36 group boxes. Each box receives its own
    ''' SolidColorBrush built through Hex2RGB, so colore must already be set when this runs.
    ''' </summary>
    Private Sub CaricaTema()
        GroupBox1.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox2.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox3.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox4.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox5.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox6.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox7.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox8.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox9.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox10.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox11.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox12.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox13.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox14.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox15.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox16.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox17.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox18.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox19.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox20.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox21.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox22.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox23.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox24.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox25.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox26.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox27.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox28.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox29.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox30.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox31.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox32.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox33.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox34.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox35.Foreground = New SolidColorBrush(Hex2RGB(colore))
        GroupBox36.Foreground = New SolidColorBrush(Hex2RGB(colore))
    End Sub

    ''' <summary>
    ''' Parses a colour string through WPF's ColorConverter and unboxes the result to a Color;
    ''' "#FFFFFFFF" gives A, R, G and B all 255, which is opaque white. A string the converter
    ''' cannot parse makes ConvertFrom throw, and nothing here catches it.
    ''' </summary>
    Private Function Hex2RGB(hex As String) As System.Windows.Media.Color
        Dim cc As New ColorConverter
        Return CType(cc.ConvertFrom(hex), System.Windows.Media.Color)
    End Function

End Class
