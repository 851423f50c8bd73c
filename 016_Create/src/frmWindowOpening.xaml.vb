' Runs a modal dialog that collects a width, a height and a gap, plus two tool codes: one for
' normal cuts and one for perforating cuts. The tool codes start from the global settings. Each
' tool button opens the SceltaTool chooser and updates the matching code and icon. The caller
' reads OK and, when it is True, reads W, H, LGap, ToolCodeO and ToolCodeP after the window
' closes.
Imports VB = Microsoft.VisualBasic
Public Class frmWindowOpening
    Private _ToolCodeO As String
    Private _ToolCodeP As String
    Private _W As Double
    Private _H As Double
    Private _LGap As Double

    ''' <summary>
    ''' The tool codes are set before InitializeComponent, because the Loaded handler builds the two
    ''' icons from them.
    ''' </summary>
    Public Sub New()
        ToolCodeO = VariabiliGlobali.VSettings.CutTool
        ToolCodeP = VariabiliGlobali.VSettings.PerforatingCutTool
        InitializeComponent()
    End Sub

    Public Property ToolCodeO As String
        Get
            Return _ToolCodeO
        End Get
        Set(ByVal value As String)
            _ToolCodeO = value
        End Set
    End Property
    Public Property ToolCodeP As String
        Get
            Return _ToolCodeP
        End Get
        Set(ByVal value As String)
            _ToolCodeP = value
        End Set
    End Property
    Public Property W As Double
        Get
            Return _W
        End Get
        Set(ByVal value As Double)
            _W = value
        End Set
    End Property
    Public Property H As Double
        Get
            Return _H
        End Get
        Set(ByVal value As Double)
            _H = value
        End Set
    End Property
    Public Property LGap As Double
        Get
            Return _LGap
        End Get
        Set(ByVal value As Double)
            _LGap = value
        End Set
    End Property

    Private Sub cmdOpTool_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOpTool.Click
        Dim TemporaryTool As New SceltaTool
        TemporaryTool.OldTool = ToolCodeO
        TemporaryTool.TipoDiTaglio = "Normal Cut"
        TemporaryTool.ShowDialog()
        ' An empty ChosenCode means nothing was chosen, so the previous code and icon stay as they
        ' were.
        If TemporaryTool.ChosenCode <> "" Then
            ToolCodeO = TemporaryTool.ChosenCode
            ' The icon is a relative resource URI, for example "/immagini/" plus the icon name
            ' from GetToolIconName plus ".ico".
            Me.imgOpTool.Source = New Windows.Media.Imaging.BitmapImage(New System.Uri("/immagini/" + GetToolIconName(TemporaryTool.ChosenCode) + ".ico", System.UriKind.Relative))
        End If
    End Sub

    Private Sub cmdPerfTool_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPerfTool.Click
        Dim TemporaryTool As New SceltaTool
        TemporaryTool.OldTool = ToolCodeP
        ' The same chooser is used as for the normal tool, but the cut-type string limits it to
        ' perforating tools.
        TemporaryTool.TipoDiTaglio = "PerforatingCut"
        TemporaryTool.ShowDialog()
        If TemporaryTool.ChosenCode <> "" Then
            ToolCodeP = TemporaryTool.ChosenCode
            Me.imgPerfTool.Source = New Windows.Media.Imaging.BitmapImage(New System.Uri("/immagini/" + GetToolIconName(TemporaryTool.ChosenCode) + ".ico", System.UriKind.Relative))
        End If
    End Sub

    ''' <summary>
    ''' OK becomes True only through cmdOk. Cancel sets it to False, and closing the window any
    ''' other way leaves its current value, which starts as False.
    ''' </summary>
    Private _OK As Boolean
    Public Property OK As Boolean
        Get
            Return _OK
        End Get
        Set(ByVal value As Boolean)
            _OK = value
        End Set
    End Property
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        OK = False
        Me.Close()
    End Sub


    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        ' The text is converted to a number before the comparison. An entry of "0" or "-5" in
        ' either box keeps the dialog open and leaves OK and the sizes unchanged.
        If updWidth.Text <= 0 Or updHeight.Text <= 0 Then Exit Sub
        OK = True
        W = updWidth.Text
        H = updHeight.Text
        ' LGap is not validated, so zero or negative gaps pass through to the caller.
        LGap = updLGap.Text
        Me.Close()
    End Sub

    Private Sub frmWindowOpening_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' The icons shown on load come from the starting codes; the click handlers change them
        ' later.
        Me.imgOpTool.Source = New Windows.Media.Imaging.BitmapImage(New System.Uri("/immagini/" + GetToolIconName(ToolCodeO) + ".ico", System.UriKind.Relative))
        Me.imgPerfTool.Source = New Windows.Media.Imaging.BitmapImage(New System.Uri("/immagini/" + GetToolIconName(ToolCodeP) + ".ico", System.UriKind.Relative))
        ImpostaLingua(CType(Me, System.Windows.Media.Visual), Me.Title)
    End Sub
End Class
