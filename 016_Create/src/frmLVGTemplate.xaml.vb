' A WPF dialog that collects a piece's width and height, an LVG count, an LVG width, four edge
' distances, a tool code and a material code, and returns them through public properties. The
' caller shows the window and then reads OK. The input properties are filled from the controls
' only on the path where OK is set to True. Tool and material come from two child dialogs, and the
' tool icon is rebuilt from the current tool code whenever it changes.
Imports System.Windows.Media.Imaging
Imports System.Windows.Input

Public Class frmLVGTemplate

    Private _W As Double
    Private _H As Double
    Private _NumLVG As Integer
    Private _LVGWidth As Double
    Private _LVGDistU As Double
    Private _LVGDistR As Double
    Private _LVGDistB As Double
    Private _LVGDistL As Double
    ''' <summary>
    ''' Starts at the default code from FunzioniGeneriche, so Window_Loaded can show an icon even if
    ''' the caller never sets Toolcode.
    ''' </summary>
    Private _Toolcode As String = FunzioniGeneriche.GetDefautlToolCode()
    Private _MatCode As String
    ''' <summary>
    ''' Set to False by cancel and to True only after cmdOk_Click accepts every field.
    ''' </summary>
    Private _OK As Boolean

    Public Property W() As Double
        Get
            Return _W
        End Get
        Set(ByVal Value As Double)
            _W = Value
        End Set
    End Property
    Public Property H() As Double
        Get
            Return _H
        End Get
        Set(ByVal Value As Double)
            _H = Value
        End Set
    End Property
    Public Property NumLVG() As Integer
        Get
            Return _NumLVG
        End Get
        Set(ByVal Value As Integer)
            _NumLVG = Value
        End Set
    End Property
    Public Property LVGWidth() As Double
        Get
            Return _LVGWidth
        End Get
        Set(ByVal Value As Double)
            _LVGWidth = Value
        End Set
    End Property
    Public Property LVGDistU() As Double
        Get
            Return _LVGDistU
        End Get
        Set(ByVal Value As Double)
            _LVGDistU = Value
        End Set
    End Property
    Public Property LVGDistR() As Double
        Get
            Return _LVGDistR
        End Get
        Set(ByVal Value As Double)
            _LVGDistR = Value
        End Set
    End Property
    Public Property LVGDistB() As Double
        Get
            Return _LVGDistB
        End Get
        Set(ByVal Value As Double)
            _LVGDistB = Value
        End Set
    End Property
    Public Property LVGDistL() As Double
        Get
            Return _LVGDistL
        End Get
        Set(ByVal Value As Double)
            _LVGDistL = Value
        End Set
    End Property
    Public Property Toolcode() As String
        Get
            Return _Toolcode
        End Get
        Set(ByVal Value As String)
            _Toolcode = Value
        End Set
    End Property
    Public Property MatCode() As String
        Get
            Return _MatCode
        End Get
        Set(ByVal Value As String)
            _MatCode = Value
        End Set
    End Property
    Public Property OK() As Boolean
        Get
            Return _OK
        End Get
        Set(ByVal Value As Boolean)
            _OK = Value
        End Set
    End Property

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        OK = False
        Me.Close()
    End Sub
    Private Sub cmdTool_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdTool.Click
        ' SceltaTool receives the current code and "*" as TipoDiTaglio. An empty ChosenCode leaves
        ' both the tool code and the icon unchanged.
        Dim a As New SceltaTool
        a.OldTool = Me.Toolcode
        a.TipoDiTaglio = "*"
        a.ShowDialog()
        If a.ChosenCode <> "" Then
            Toolcode = a.ChosenCode
            ' The icon URI is built as /immagini/ plus the icon name plus .ico, relative to the
            ' application, in the same way as in Window_Loaded.
            Me.imgTool.Source = New System.Windows.Media.Imaging.BitmapImage(New System.Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(a.ChosenCode) & ".ico", UriKind.Relative))
        End If
    End Sub
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.imgTool.Source = New System.Windows.Media.Imaging.BitmapImage(New System.Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(Toolcode) & ".ico", UriKind.Relative))
        Lingua.ImpostaLingua(Me, Me.Title)
        ' Focus goes to the width control first.
        updW.Focus()
        updW.internalFocus()
    End Sub
    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        ' All eight fields must be strictly positive. Because And does not short-circuit, every
        ' field is converted. If any field fails the test, for example W=600, H=400 and a count of
        ' 0, nothing is assigned and the window stays open.
        If CDbl(updH.Text) > 0 And CDbl(updW.Text) > 0 And CDbl(updNStrips.Text) > 0 And CDbl(updLVGW.Text) > 0 And CDbl(updDistU.Text) > 0 And CDbl(updDistR.Text) > 0 And CDbl(updDistL.Text) > 0 And CDbl(updDistB.Text) > 0 Then
            W = updW.Text
            H = updH.Text
            ' Text is implicitly converted to Integer, so "2.5" rounds to even and gives 2.
            NumLVG = updNStrips.Text
            LVGWidth = updLVGW.Text
            LVGDistU = updDistU.Text
            LVGDistR = updDistR.Text
            LVGDistL = updDistL.Text
            LVGDistB = updDistB.Text
            ' The material code is whatever the label shows, whether or not a material was picked
            ' in this session.
            MatCode = Me.lblMatCode.Content.ToString
            OK = True
            Me.Close()
        End If
    End Sub
    Private Sub cmdDaMAtDb_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDaMAtDb.Click
        Dim a As New frmSceltaMat
        a.ShowDialog()
        ' An empty SelectedMat keeps the previous label.
        If a.SelectedMat <> "" Then
            Me.lblMatCode.Content = a.SelectedMat
        End If

    End Sub

    ''' <summary>
    ''' Pressing Tab in the top distance copies its text into the bottom, left and right distances,
    ''' so one entry fills all four edges. Each edge can still be edited afterward.
    ''' </summary>
    Private Sub updDistU_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updDistU.PreviewKeyDown
        If e.Key = Key.Tab Then
            updDistB.Text = sender.text
            updDistL.Text = sender.text
            updDistR.Text = sender.text
        End If
    End Sub
End Class
