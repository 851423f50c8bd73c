''' <summary>
''' Form caratteristiche Pocket fresatura piano
''' </summary>
Public Class frmFresaturaPiano
    ''' <summary>
    ''' Each property below wraps a plain backing field that is filled only when OK is accepted;
    ''' until then it keeps Double's default of zero.
    ''' </summary>
    Dim _Xsize As Double
    ''' <summary>
    ''' Dimenzione asse x
    ''' </summary>
    Public Property Xsize() As Double
        Get
            Return _Xsize
        End Get
        Set(ByVal value As Double)
            _Xsize = value
        End Set
    End Property

    Dim _Ysize As Double
    ''' <summary>
    ''' misura asse y
    ''' </summary>
    Public Property Ysize() As Double
        Get
            Return _Ysize
        End Get
        Set(ByVal value As Double)
            _Ysize = value
        End Set
    End Property


    ''' <summary>
    ''' Holds the overlap exactly as typed, with no range or sign check applied here.
    ''' </summary>
    Dim _Over As Double
    ''' <summary>
    ''' Percentuale di over lap
    ''' </summary>
    Public Property Over() As Double
        Get
            Return _Over
        End Get
        Set(ByVal value As Double)
            _Over = value
        End Set
    End Property

    Dim _Diameter As Double
    ''' <summary>
    ''' Diametro dellìutensile
    ''' </summary>
    Public Property Diameter() As Double
        Get
            Return _Diameter
        End Get
        Set(ByVal value As Double)
            _Diameter = value
        End Set
    End Property

    ''' <summary>
    ''' Stays False unless a valid OK closes the window, so callers should check it before using the
    ''' sizes.
    ''' </summary>
    Dim _OKPressed As Boolean
    ''' <summary>
    ''' Conferma di inserimento utensile
    ''' </summary>
    Public Property OKPressed() As Boolean
        Get
            Return _OKPressed
        End Get
        Set(ByVal value As Boolean)
            _OKPressed = value
        End Set
    End Property

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        OKPressed = False
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        ' All four boxes must parse as numbers; if any fails, the handler does nothing and the
        ' window stays open.
        If IsNumeric(txtPanelX.Text) And IsNumeric(txtPanelY.Text) And IsNumeric(txtOver.Text) And _
        IsNumeric(txtDiameter.Text) Then

            ' CDbl parses using the current culture's number format.
            Xsize = CDbl(txtPanelX.Text)
            Ysize = CDbl(txtPanelY.Text)
            Over = CDbl(txtOver.Text)
            Diameter = CDbl(txtDiameter.Text)
            ' Set before Close so the caller sees True once the dialog returns.
            OKPressed = True
            Me.Close()
        End If
    End Sub


End Class
