' A WPF dialog that collects the opening and outer width and height, a thickness, an oval-opening
' choice and three tool codes for a template. The caller sets the properties, shows the window,
' then reads them back once it closes. The tool buttons open a SceltaTool window and store the
' chosen code and its icon. cmdOk copies the text fields into the properties only when they pass
' validation. OK tells the caller whether the values were confirmed.
Imports System.Windows

Public Class frmDFTemplate
    Inherits Window
    ''' <summary>
    ''' OK stays False unless cmdOk_Click accepts the input, so closing by Cancel or by the title
    ''' bar both read as not confirmed.
    ''' </summary>
    Private _OK As Boolean
    Public Property OK() As Boolean
        Get
            Return Me._OK
        End Get
        Set(ByVal Value As Boolean)
            Me._OK = Value
        End Set
    End Property
    Private _OpenW As Double
    Public Property OpenW() As Double
        Get
            Return Me._OpenW
        End Get
        Set(ByVal Value As Double)
            Me._OpenW = Value
        End Set
    End Property
    Private _OpenH As Double
    Public Property OpenH() As Double
        Get
            Return Me._OpenH
        End Get
        Set(ByVal Value As Double)
            Me._OpenH = Value
        End Set
    End Property
    Private _ExtW As Double
    Public Property ExtW() As Double
        Get
            Return Me._ExtW
        End Get
        Set(ByVal Value As Double)
            Me._ExtW = Value
        End Set
    End Property
    Private _ExtH As Double
    Public Property ExtH() As Double
        Get
            Return Me._ExtH
        End Get
        Set(ByVal Value As Double)
            Me._ExtH = Value
        End Set
    End Property
    Private _OvalOpening As Boolean
    Public Property OvalOpening() As Boolean
        Get
            Return Me._OvalOpening
        End Get
        Set(ByVal Value As Boolean)
            Me._OvalOpening = Value
        End Set
    End Property

    ''' <summary>
    ''' Each tool code starts from GetDefautlToolCode when the window is constructed, so
    ''' Window_Loaded has a code to build an icon from even if the caller sets none.
    ''' </summary>
    Private _OToolCode As String = GetDefautlToolCode()

    Public Property OToolCode() As String
        Get
            Return Me._OToolCode
        End Get
        Set(ByVal Value As String)
            Me._OToolCode = Value
        End Set
    End Property
    Private _EToolCode As String = GetDefautlToolCode()

    Public Property EToolCode() As String
        Get
            Return Me._EToolCode
        End Get
        Set(ByVal Value As String)
            Me._EToolCode = Value
        End Set
    End Property

    Private _CToolCode As String = GetDefautlToolCode()

    Public Property CToolCode() As String
        Get
            Return Me._CToolCode
        End Get
        Set(ByVal Value As String)
            Me._CToolCode = Value
        End Set
    End Property


    Private _Thickness As Double
    Public Property Thickness() As Double
        Get
            Return Me._Thickness
        End Get
        Set(ByVal Value As Double)
            Me._Thickness = Value
        End Set
    End Property
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        OK = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Chooses the outer tool. The current EToolCode goes in as OldTool with cut type "ReverseCut".
    ''' An empty ChosenCode leaves both the code and the icon unchanged. Otherwise the icon becomes
    ''' the relative resource "/immagini/" + icon name + ".ico".
    ''' </summary>
    Private Sub cmdOutTool_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOutTool.Click
        Dim FrmSceltaTool As New SceltaTool
        FrmSceltaTool.OldTool = EToolCode
        FrmSceltaTool.TipoDiTaglio = "ReverseCut"
        FrmSceltaTool.ShowDialog()
        If FrmSceltaTool.ChosenCode <> "" Then
            EToolCode = FrmSceltaTool.ChosenCode
            imgOutTool.Source = New Media.Imaging.BitmapImage(New Uri("/immagini/" + GetToolIconName(FrmSceltaTool.ChosenCode) + ".ico", UriKind.Relative))
        End If
    End Sub

    ''' <summary>
    ''' Works like the outer-tool button, but for CToolCode with cut type "V-Groove", and it updates
    ''' imgCTool.
    ''' </summary>
    Private Sub cmdCTool_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCTool.Click
        Dim FrmSceltaTool As New SceltaTool
        FrmSceltaTool.OldTool = CToolCode
        FrmSceltaTool.TipoDiTaglio = "V-Groove"
        FrmSceltaTool.ShowDialog()
        If FrmSceltaTool.ChosenCode <> "" Then
            CToolCode = FrmSceltaTool.ChosenCode
            imgCTool.Source = New Media.Imaging.BitmapImage(New Uri("/immagini/" + GetToolIconName(FrmSceltaTool.ChosenCode) + ".ico", UriKind.Relative))
        End If
    End Sub

    ''' <summary>
    ''' The icons come from the codes present at load time, so callers must assign the tool
    ''' properties before showing the window. Focus goes to the opening-width field through both
    ''' Focus and internalFocus.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        imgOutTool.Source = New Media.Imaging.BitmapImage(New Uri("/immagini/" + GetToolIconName(EToolCode) + ".ico", UriKind.Relative))
        imgInTool.Source = New Media.Imaging.BitmapImage(New Uri("/immagini/" + GetToolIconName(OToolCode) + ".ico", UriKind.Relative))
        imgCTool.Source = New Media.Imaging.BitmapImage(New Uri("/immagini/" + GetToolIconName(CToolCode) + ".ico", UriKind.Relative))
        ImpostaLingua(Me, Title)
        updWO.Focus()
        updWO.internalFocus()
    End Sub


    ''' <summary>
    ''' Chooses the inner tool. It reads and writes OToolCode, also with cut type "ReverseCut", and
    ''' it updates imgInTool.
    ''' </summary>
    Private Sub cmdInTool_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdInTool.Click
        Dim FrmSceltaTool As New SceltaTool
        FrmSceltaTool.OldTool = OToolCode
        FrmSceltaTool.TipoDiTaglio = "ReverseCut"
        FrmSceltaTool.ShowDialog()
        If FrmSceltaTool.ChosenCode <> "" Then
            OToolCode = FrmSceltaTool.ChosenCode
            imgInTool.Source = New Media.Imaging.BitmapImage(New Uri("/immagini/" + GetToolIconName(FrmSceltaTool.ChosenCode) + ".ico", UriKind.Relative))
        End If
    End Sub

    ''' <summary>
    ''' All five fields must be numeric, and the four dimensions must be strictly positive.
    ''' Thickness is only checked as numeric, so 0 or a negative value passes. For example, an
    ''' opening width of "0" fails the inner test. On failure nothing is stored and the window stays
    ''' open without a message. The CDbl calls run only after every field has passed IsNumeric.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        If IsNumeric(updWO.Text) And IsNumeric(updHO.Text) And IsNumeric(updWE.Text) And IsNumeric(updHE.Text) And IsNumeric(updTick.Text) Then
            If CDbl(updWO.Text) > 0 And CDbl(updHO.Text) > 0 And CDbl(updWE.Text) > 0 And CDbl(updHE.Text) > 0 Then
                OpenW = CDbl(updWO.Text)
                OpenH = CDbl(updHO.Text)
                ExtW = CDbl(updWE.Text)
                ExtH = CDbl(updHE.Text)
                ' OvalOpening is True only when rdbCropMarkTypeC is checked, and is set together
                ' with the dimensions.
                OvalOpening = rdbCropMarkTypeC.IsChecked
                Thickness = CDbl(updTick.Text)
                OK = True
                Me.Close()
            End If
        End If
    End Sub


End Class
