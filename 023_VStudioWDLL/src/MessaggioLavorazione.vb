Imports System.Windows
Public Class MessaggioLavorazione

#Region "Dichiarazione dele variabili"
    ''' <summary>
    ''' Set to 0 by the constructor; no shown code gives meaning to any value, so the meaning of
    ''' each number is up to its callers.
    ''' </summary>
    Private _Type As Integer
    ''' <summary>
    ''' The three flags below have no initializer and start False, the Boolean default; the
    ''' constructor sets two of them to False again.
    ''' </summary>
    Private _SendMsgMonitor As Boolean
    Private _Pausa As Boolean
    Private _ZRoxyAfter As Boolean

    ''' <summary>
    ''' String fields without an initializer start as Nothing, not as an empty string, so code
    ''' reading any _C member other than the two counters must handle Nothing. Each label caption
    ''' here is paired with a Visibility field that starts Hidden.
    ''' </summary>
    Private _lblRev1_C As String
    Private _lblRev1_V As System.Windows.Visibility = Visibility.Hidden

    Private _lblRev2_C As String
    Private _lblRev2_V As System.Windows.Visibility = Visibility.Hidden

    ''' <summary>
    ''' Unlike most captions in this class, this string has no Visibility partner, so nothing here
    ''' can hide or show it.
    ''' </summary>
    Private _lblPressione_C As String

    ''' <summary>
    ''' Caption for the Dx side; its Visibility partner follows and, like the Sx pair, starts
    ''' Hidden.
    ''' </summary>
    Private _lblLayDx_C As String

    Private _lblLayDx_V As System.Windows.Visibility = Visibility.Hidden

    Private _lblLaySx_C As String
    Private _lblLaySx_V As System.Windows.Visibility = Visibility.Hidden

    ''' <summary>
    ''' General message caption, starting Nothing and hidden.
    ''' </summary>
    Private _lblMessVarie_C As String
    Private _lblMessVarie_V As System.Windows.Visibility = Visibility.Hidden

    ''' <summary>
    ''' These two Booleans start False, the Boolean default, and nothing in this class sets them
    ''' otherwise.
    ''' </summary>
    Private _cmdToLeft_E As Boolean
    Private _cmdToRight_E As Boolean

    ''' <summary>
    ''' The two stop commands have separate Visibility fields, so either can be shown or hidden
    ''' without affecting the other; both start Hidden.
    ''' </summary>
    Private _cmdStop_V As System.Windows.Visibility = Visibility.Hidden

    Private _cmdStopFP_V As System.Windows.Visibility = Visibility.Hidden

    ''' <summary>
    ''' Tool message caption and its Visibility; the caption starts Nothing.
    ''' </summary>
    Private _lblMessTool_V As System.Windows.Visibility = Visibility.Hidden
    Private _lblMessTool_C As String

    ''' <summary>
    ''' Two tool image slots, each with its own Visibility and ImageSource. The sources start
    ''' Nothing, so setting a slot Visible before assigning its source leaves a WPF Image with no
    ''' picture to draw.
    ''' </summary>
    Private _imgMessTool_V As System.Windows.Visibility = Visibility.Hidden
    Private _imgMessTool2_V As System.Windows.Visibility = Visibility.Hidden
    Private _imgMessTool_S As System.Windows.Media.ImageSource
    Private _imgMessTool2_S As System.Windows.Media.ImageSource

    ''' <summary>
    ''' Two colour image slots for H1 and H2, arranged the same way as the tool images: a Visibility
    ''' starting Hidden and an ImageSource starting Nothing.
    ''' </summary>
    Private _imgColorH1_V As System.Windows.Visibility = Visibility.Hidden
    Private _imgColorH2_V As System.Windows.Visibility = Visibility.Hidden
    Private _imgColorH1_S As System.Windows.Media.ImageSource
    Private _imgColorH2_S As System.Windows.Media.ImageSource


    ''' <summary>
    ''' Three blade image slots numbered 1 to 3, each a Visibility and ImageSource pair; the three
    ''' slots are independent fields, not an indexed collection.
    ''' </summary>
    Private _imgMessBlade1_V As System.Windows.Visibility = Visibility.Hidden
    Private _imgMessBlade1_S As System.Windows.Media.ImageSource
    Private _imgMessBlade2_V As System.Windows.Visibility = Visibility.Hidden
    Private _imgMessBlade2_S As System.Windows.Media.ImageSource
    Private _imgMessBlade3_V As System.Windows.Visibility = Visibility.Hidden
    Private _imgMessBlade3_S As System.Windows.Media.ImageSource

    ''' <summary>
    ''' Caption labels for the same three blade slots; a blade's image and its label are shown or
    ''' hidden independently.
    ''' </summary>
    Private _lblMessBlade1_V As System.Windows.Visibility = Visibility.Hidden
    Private _lblMessBlade1_C As String
    Private _lblMessBlade2_V As System.Windows.Visibility = Visibility.Hidden
    Private _lblMessBlade2_C As String
    Private _lblMessBlade3_V As System.Windows.Visibility = Visibility.Hidden
    Private _lblMessBlade3_C As String

    ''' <summary>
    ''' Single Visibility with no caption or image partner in this class.
    ''' </summary>
    Private _grdAlertProf_V As System.Windows.Visibility = Visibility.Hidden


    ''' <summary>
    ''' The three head images have only a Visibility field and no ImageSource, unlike the blade and
    ''' tool images.
    ''' </summary>
    Private _imgMessHead1_V As System.Windows.Visibility = Visibility.Hidden
    Private _imgMessHead2_V As System.Windows.Visibility = Visibility.Hidden
    Private _imgMessHead3_V As System.Windows.Visibility = Visibility.Hidden

    ''' <summary>
    ''' Caption and Visibility for each of the three head labels, matching the numbering of the head
    ''' images above.
    ''' </summary>
    Private _lblMessHead1_V As System.Windows.Visibility = Visibility.Hidden
    Private _lblMessHead1_C As String
    Private _lblMessHead2_V As System.Windows.Visibility = Visibility.Hidden
    Private _lblMessHead2_C As String
    Private _lblMessHead3_V As System.Windows.Visibility = Visibility.Hidden
    Private _lblMessHead3_C As String

    ''' <summary>
    ''' All four positions start at -100 instead of the Double default 0, so a reader can tell a
    ''' never-assigned position from a real 0 only by comparing against -100.
    ''' </summary>
    Private _posR1 As Double = -100
    Private _posR2 As Double = -100
    Private _posP1 As Double = -100
    Private _posP2 As Double = -100

    ''' <summary>
    ''' Starts Nothing; only the property below reads or writes it here.
    ''' </summary>
    Private _lastTool As String

    ''' <summary>
    ''' The two counters are strings starting at "0", not numbers; to step one, a caller must parse
    ''' it, add, and format it back, for example "0" to 0 to 1 to "1".
    ''' </summary>
    Private _lblCounterPezziL_C As String = "0"
    Private _lblCounterPezziR_C As String = "0"

    ''' <summary>
    ''' Reference stored as given; starts Nothing until the hc property is set.
    ''' </summary>
    Private _hc As HeadsConfig
#End Region
#Region "Proprietà pubbliche"
    ''' <summary>
    ''' Properties declared without an access modifier are Public in Visual Basic, so every property
    ''' below is readable and writable from outside the class.
    ''' </summary>
    Property Type() As Integer
        Get
            Return _Type
        End Get
        Set(ByVal value As Integer)
            _Type = value
        End Set
    End Property
    Property SendMsgMonitor() As Boolean
        Get
            Return _SendMsgMonitor
        End Get
        Set(ByVal value As Boolean)
            _SendMsgMonitor = value
        End Set
    End Property

    Property Pausa() As Boolean
        Get
            Return _Pausa
        End Get
        Set(ByVal value As Boolean)
            _Pausa = value
        End Set
    End Property
    Property ZRoxyAfter() As Boolean
        Get
            Return _ZRoxyAfter
        End Get
        Set(ByVal value As Boolean)
            _ZRoxyAfter = value
        End Set
    End Property
    ''' <summary>
    ''' Label caption and its Visibility are separate properties; setting a caption does not make it
    ''' visible, and hiding it does not clear the text.
    ''' </summary>
    Property lblRev1_C() As String
        Get
            Return _lblRev1_C
        End Get
        Set(ByVal value As String)
            _lblRev1_C = value
        End Set
    End Property
    Property lblRev1_V() As System.Windows.Visibility
        Get
            Return _lblRev1_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _lblRev1_V = value
        End Set
    End Property
    Property lblRev2_C() As String
        Get
            Return _lblRev2_C
        End Get
        Set(ByVal value As String)
            _lblRev2_C = value
        End Set
    End Property
    Property lblRev2_V() As System.Windows.Visibility
        Get
            Return _lblRev2_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _lblRev2_V = value
        End Set
    End Property

    ''' <summary>
    ''' Read and write with no check, so Nothing or any text is stored as given.
    ''' </summary>
    Property lblPressione_C() As String
        Get
            Return _lblPressione_C
        End Get
        Set(ByVal value As String)
            _lblPressione_C = value
        End Set
    End Property

    Property lblLayDx_C() As String
        Get
            Return _lblLayDx_C
        End Get
        Set(ByVal value As String)
            _lblLayDx_C = value
        End Set
    End Property
    Property lblLayDx_V() As System.Windows.Visibility
        Get
            Return _lblLayDx_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _lblLayDx_V = value
        End Set
    End Property
    Property lblLaySx_C() As String
        Get
            Return _lblLaySx_C
        End Get
        Set(ByVal value As String)
            _lblLaySx_C = value
        End Set
    End Property
    Property lblLaySx_V() As System.Windows.Visibility
        Get
            Return _lblLaySx_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _lblLaySx_V = value
        End Set
    End Property
    Property lblMessVarie_C() As String
        Get
            Return _lblMessVarie_C
        End Get
        Set(ByVal value As String)
            _lblMessVarie_C = value
        End Set
    End Property
    Property lblMessVarie_V() As System.Windows.Visibility
        Get
            Return _lblMessVarie_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _lblMessVarie_V = value
        End Set
    End Property
    ''' <summary>
    ''' Plain stored flags; setting them here changes nothing else in this class.
    ''' </summary>
    Property cmdToLeft_E() As Boolean
        Get
            Return _cmdToLeft_E
        End Get
        Set(ByVal value As Boolean)
            _cmdToLeft_E = value
        End Set
    End Property
    Property cmdToRight_E() As Boolean
        Get
            Return _cmdToRight_E
        End Get
        Set(ByVal value As Boolean)
            _cmdToRight_E = value
        End Set
    End Property

    ''' <summary>
    ''' Each stop Visibility is stored as given, with no link to the other stop or to Pausa.
    ''' </summary>
    Property cmdStop_V() As System.Windows.Visibility
        Get
            Return _cmdStop_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _cmdStop_V = value
        End Set
    End Property
    Property cmdStopFP_V() As System.Windows.Visibility
        Get
            Return _cmdStopFP_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _cmdStopFP_V = value
        End Set
    End Property
    Property lblMessTool_V() As System.Windows.Visibility
        Get
            Return _lblMessTool_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _lblMessTool_V = value
        End Set
    End Property
    Property lblMessTool_C() As String
        Get
            Return _lblMessTool_C
        End Get
        Set(ByVal value As String)
            _lblMessTool_C = value
        End Set
    End Property
    Property imgMessTool_V() As System.Windows.Visibility
        Get
            Return _imgMessTool_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _imgMessTool_V = value
        End Set
    End Property
    Property imgMessTool2_V() As System.Windows.Visibility
        Get
            Return _imgMessTool2_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _imgMessTool2_V = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the ImageSource reference as given; Nothing is accepted and clears the slot's
    ''' picture.
    ''' </summary>
    Property imgMessTool_S() As System.Windows.Media.ImageSource
        Get
            Return _imgMessTool_S
        End Get
        Set(ByVal value As System.Windows.Media.ImageSource)
            _imgMessTool_S = value
        End Set
    End Property
    Property imgMessTool2_S() As System.Windows.Media.ImageSource
        Get
            Return _imgMessTool2_S
        End Get
        Set(ByVal value As System.Windows.Media.ImageSource)
            _imgMessTool2_S = value
        End Set
    End Property

    Property imgColorH1_V() As System.Windows.Visibility
        Get
            Return _imgColorH1_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _imgColorH1_V = value
        End Set
    End Property

    Property imgColorH2_V() As System.Windows.Visibility
        Get
            Return _imgColorH2_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _imgColorH2_V = value
        End Set
    End Property

    Property imgColorH1_S() As System.Windows.Media.ImageSource
        Get
            Return _imgColorH1_S
        End Get
        Set(ByVal value As System.Windows.Media.ImageSource)
            _imgColorH1_S = value
        End Set
    End Property

    Property imgColorH2_S() As System.Windows.Media.ImageSource
        Get
            Return _imgColorH2_S
        End Get
        Set(ByVal value As System.Windows.Media.ImageSource)
            _imgColorH2_S = value
        End Set
    End Property


    ''' <summary>
    ''' The blade image, blade label, head image and head label properties all follow one pattern:
    ''' each stores a single field and keeps no link to its paired member.
    ''' </summary>
    Property imgMessBlade1_V() As System.Windows.Visibility
        Get
            Return _imgMessBlade1_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _imgMessBlade1_V = value
        End Set
    End Property
    Property imgMessBlade1_S() As System.Windows.Media.ImageSource
        Get
            Return _imgMessBlade1_S
        End Get
        Set(ByVal value As System.Windows.Media.ImageSource)
            _imgMessBlade1_S = value
        End Set
    End Property
    Property imgMessBlade2_V() As System.Windows.Visibility
        Get
            Return _imgMessBlade2_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _imgMessBlade2_V = value
        End Set
    End Property
    Property imgMessBlade2_S() As System.Windows.Media.ImageSource
        Get
            Return _imgMessBlade2_S
        End Get
        Set(ByVal value As System.Windows.Media.ImageSource)
            _imgMessBlade2_S = value
        End Set
    End Property
    Property imgMessBlade3_V() As System.Windows.Visibility
        Get
            Return _imgMessBlade3_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _imgMessBlade3_V = value
        End Set
    End Property
    Property imgMessBlade3_S() As System.Windows.Media.ImageSource
        Get
            Return _imgMessBlade3_S
        End Get
        Set(ByVal value As System.Windows.Media.ImageSource)
            _imgMessBlade3_S = value
        End Set
    End Property

    Property lblMessBlade1_V() As System.Windows.Visibility
        Get
            Return _lblMessBlade1_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _lblMessBlade1_V = value
        End Set
    End Property
    Property lblMessBlade1_C() As String
        Get
            Return _lblMessBlade1_C
        End Get
        Set(ByVal value As String)
            _lblMessBlade1_C = value
        End Set
    End Property
    Property lblMessBlade2_V() As System.Windows.Visibility
        Get
            Return _lblMessBlade2_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _lblMessBlade2_V = value
        End Set
    End Property
    Property lblMessBlade2_C() As String
        Get
            Return _lblMessBlade2_C
        End Get
        Set(ByVal value As String)
            _lblMessBlade2_C = value
        End Set
    End Property
    Property lblMessBlade3_V() As System.Windows.Visibility
        Get
            Return _lblMessBlade3_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _lblMessBlade3_V = value
        End Set
    End Property
    Property lblMessBlade3_C() As String
        Get
            Return _lblMessBlade3_C
        End Get
        Set(ByVal value As String)
            _lblMessBlade3_C = value
        End Set
    End Property
    ''' <summary>
    ''' Only Visibility is exposed for this element, matching its single backing field.
    ''' </summary>
    Property grdAlertProf_V() As System.Windows.Visibility
        Get
            Return _grdAlertProf_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _grdAlertProf_V = value
        End Set
    End Property
    Property imgMessHead1_V() As System.Windows.Visibility
        Get
            Return _imgMessHead1_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _imgMessHead1_V = value
        End Set
    End Property
    Property imgMessHead2_V() As System.Windows.Visibility
        Get
            Return _imgMessHead2_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _imgMessHead2_V = value
        End Set
    End Property
    Property imgMessHead3_V() As System.Windows.Visibility
        Get
            Return _imgMessHead3_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _imgMessHead3_V = value
        End Set
    End Property
    Property lblMessHead1_V() As System.Windows.Visibility
        Get
            Return _lblMessHead1_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _lblMessHead1_V = value
        End Set
    End Property
    Property lblMessHead1_C() As String
        Get
            Return _lblMessHead1_C
        End Get
        Set(ByVal value As String)
            _lblMessHead1_C = value
        End Set
    End Property
    Property lblMessHead2_V() As System.Windows.Visibility
        Get
            Return _lblMessHead2_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _lblMessHead2_V = value
        End Set
    End Property
    Property lblMessHead2_C() As String
        Get
            Return _lblMessHead2_C
        End Get
        Set(ByVal value As String)
            _lblMessHead2_C = value
        End Set
    End Property
    Property lblMessHead3_V() As System.Windows.Visibility
        Get
            Return _lblMessHead3_V
        End Get
        Set(ByVal value As System.Windows.Visibility)
            _lblMessHead3_V = value
        End Set
    End Property
    Property lblMessHead3_C() As String
        Get
            Return _lblMessHead3_C
        End Get
        Set(ByVal value As String)
            _lblMessHead3_C = value
        End Set
    End Property
    ''' <summary>
    ''' Getters return -100 until a caller assigns a position; any Double, including NaN or negative
    ''' values, is stored unchecked.
    ''' </summary>
    Property posR1() As Double
        Get
            Return _posR1
        End Get
        Set(ByVal value As Double)
            _posR1 = value
        End Set
    End Property
    Property posR2() As Double
        Get
            Return _posR2
        End Get
        Set(ByVal value As Double)
            _posR2 = value
        End Set
    End Property
    Property posP1() As Double
        Get
            Return _posP1
        End Get
        Set(ByVal value As Double)
            _posP1 = value
        End Set
    End Property
    Property posP2() As Double
        Get
            Return _posP2
        End Get
        Set(ByVal value As Double)
            _posP2 = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as given with no comparison to the previous value.
    ''' </summary>
    Property lastTool() As String
        Get
            Return _lastTool
        End Get
        Set(ByVal value As String)
            _lastTool = value
        End Set
    End Property
    ''' <summary>
    ''' Setter accepts any string, so nothing here keeps the counter numeric; a non-numeric value
    ''' reaches whatever reads it.
    ''' </summary>
    Property lblCounterPezziL_C() As String
        Get
            Return _lblCounterPezziL_C
        End Get
        Set(ByVal value As String)
            _lblCounterPezziL_C = value
        End Set
    End Property
    Property lblCounterPezziR_C() As String
        Get
            Return _lblCounterPezziR_C
        End Get
        Set(ByVal value As String)
            _lblCounterPezziR_C = value
        End Set
    End Property
    ''' <summary>
    ''' Returns whatever was last assigned, or Nothing if never set.
    ''' </summary>
    Property hc() As HeadsConfig
        Get
            Return _hc
        End Get
        Set(ByVal value As HeadsConfig)
            _hc = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Assigns through the properties rather than the fields, with values equal to what those
    ''' fields already hold after construction; all other starting state comes only from the field
    ''' initializers above.
    ''' </summary>
    Sub New()
        Type = 0
        SendMsgMonitor = False
        Pausa = False
    End Sub

End Class
