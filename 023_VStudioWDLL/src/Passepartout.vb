' Models a passepartout board: its width and height, flags, text fields, float items and a list of
' opening elements whose extent GetGlobalBounds measures. The element list is a MyList that raises
' ItemAdded from its own Add, and Passepartout handles that event to point each newly added
' element's ParentPassepartout back at itself. Because of that link, elements should be added
' through MyList.Add. SystemInfo is a separate holder of version strings that serializes itself to
' an XML file.
Imports System.IO
Imports System.Collections.ObjectModel


Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Xml.Serialization
Imports VStudioClass.FloatMat


<CLSCompliant(False)> _
Public Class Passepartout

#Region "Private Members"

    Private _W As Double
    Private _H As Double
    ''' <summary>
    ''' WithEvents is what lets PassElements_Added handle ItemAdded. Assigning a new MyList through
    ''' the PassElements setter moves that handler onto the new list, so added elements still get
    ''' their parent link.
    ''' </summary>
    Private WithEvents _PassElements As New MyList(Of PassElement)
    Private _MyCanvas As Canvas
    Private _Notes As String
    Private _Path As String
    Private _UM As String
    Private _isBox As Boolean
    Public Property isBox() As Boolean
        Get
            Return _isBox
        End Get
        Set(ByVal value As Boolean)
            _isBox = value
        End Set
    End Property
    Private _Floats As New List(Of VStudioClass.FloatMat)
    Public Property Floats() As List(Of VStudioClass.FloatMat)
        Get
            Return _Floats
        End Get
        Set(ByVal value As List(Of VStudioClass.FloatMat))
            _Floats = value
        End Set
    End Property
    Private _isFloat As Boolean = False
    Public Property isFloat() As Boolean
        Get
            Return _isFloat
        End Get
        Set(ByVal value As Boolean)
            _isFloat = value
        End Set
    End Property


    Dim _FaceDownCut As Boolean = False
    'Faccia sotto dove appoggia il passepartout
    Public Property FaceDownCut() As Boolean
        Get
            Return _FaceDownCut
        End Get
        Set(ByVal value As Boolean)
            _FaceDownCut = value
        End Set
    End Property

    Private _Info As String = ""
    Public Property Info() As String
        Get
            Return _Info
        End Get
        Set(ByVal value As String)
            _Info = value
        End Set
    End Property
#End Region

#Region "Public Members"

    ''' <summary>
    ''' Only the size and Path are set here. Notes, UM and MyCanvas stay Nothing until they are
    ''' assigned.
    ''' </summary>
    Sub New(ByVal WVal As Double, ByVal HVal As Double)
        Me._H = HVal
        Me._W = WVal
        Me._Path = ""
    End Sub

    Property Width() As Double
        Get
            Return Me._W
        End Get
        Set(ByVal value As Double)
            Me._W = value
        End Set
    End Property

    Property Height() As Double
        Get
            Return Me._H
        End Get
        Set(ByVal value As Double)
            Me._H = value
        End Set
    End Property

    Property MyCanvas() As System.Windows.Controls.Canvas
        Get
            Return Me._MyCanvas
        End Get
        Set(ByVal value As System.Windows.Controls.Canvas)
            Me._MyCanvas = value
        End Set
    End Property
    'Collection di passelements
    Property PassElements() As MyList(Of PassElement)
        Get
            Return Me._PassElements
        End Get
        Set(ByVal value As MyList(Of PassElement))
            Me._PassElements = value
        End Set
    End Property


    Property Notes() As String
        Get
            Return Me._Notes
        End Get
        Set(ByVal value As String)
            Me._Notes = value
        End Set
    End Property

    Property UM() As String
        Get
            Return Me._UM
        End Get
        Set(ByVal value As String)
            Me._UM = value
        End Set
    End Property
    Property Path() As String
        Get
            Return Me._Path
        End Get
        Set(ByVal value As String)
            Me._Path = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the far right and bottom edges of the openings, each measured from the origin as
    ''' position plus bottom bounds. Example: an opening at X 50 with width 200 gives 250. With no
    ''' openings both values stay at 0, which keeps them non-negative as Size requires.
    ''' </summary>
    Public Function GetGlobalBounds() As Size
        Dim X As Double = 0
        Dim Y As Double = 0
        ' Each axis takes its maximum separately, so X and Y can come from different elements.
        ' Example: A at (0,0) with bounds 100x10 and B at (10,50) with bounds 20x20 give 100 for X
        ' and 70 for Y.
        For Each elem As PassElement In PassElements
            If elem.Position.X + elem.bottomBoundsreal.Width > X Then
                X = elem.Position.X + elem.bottomBoundsreal.Width
            End If
            If elem.Position.Y + elem.bottomBoundsreal.Height > Y Then
                Y = elem.Position.Y + elem.bottomBoundsreal.Height
            End If
        Next

        Return New Size(X, Y)
    End Function

#End Region
    'ogni volta che viene aggiunto un elemento al pass puoi dare al pass un riferimento a se stesso
    Private Sub PassElements_Added() Handles _PassElements.ItemAdded
        ' This relies on Add appending, so Last is the element just added. Elements that bypass
        ' MyList.Add, through Insert, AddRange or a call made on a List(Of T) variable, never get
        ' a parent.
        _PassElements.Last.ParentPassepartout = Me
    End Sub
End Class

Public Class MyList(Of T)
    Inherits List(Of T)
    Public Event ItemAdded()
    ''' <summary>
    ''' Overloads hides the base Add by signature; it does not override it. A call made through a
    ''' List(Of T) reference therefore runs the base Add, and no event is raised.
    ''' </summary>
    Overloads Sub Add(ByVal obj As T)
        MyBase.Add(obj)
        ' The event carries no arguments, so a handler has to find the new item itself, as
        ' Passepartout does with Last.
        RaiseEvent ItemAdded()
    End Sub

End Class
''' <summary>
''' Every string property starts as an empty string, not Nothing. XmlSerializer therefore writes an
''' element for each one even when no version was ever assigned.
''' </summary>
<CLSCompliant(False)>
Public Class SystemInfo
    'SYSTEM
    Public Property CreateVersion() As String = ""
    'Tutto lo schema Wpf
    Public Property VStudioMenuVersion() As String = ""
    Public Property VSettingsVersion() As String = ""
    'SmartCut
    Public Property SmartCutVersion() As String = ""
    'Easy Box
    Public Property ImagecutVersion() As String = ""
    Public Property EasyBoxVersion() As String = ""
    Public Property DiagVersion() As String = ""
    Public Property VStudioClassVersion() As String = ""
    Public Property ZeroWpfVersion() As String = ""
    Public Property MatdbVersion() As String = ""
    'Tutto lo schema Beldeno
    Public Property VStudioClassFW4Version() As String = ""
    Public Property InDLLVersion() As String = ""
    Public Property BiarcVersion() As String = ""
    Public Property DorvoNixVersion() As String = ""
    Public Property ComcncVersion() As String = ""
    Public Property Intrp32Version() As String = ""
    Public Property FWVersionBeldeno() As String = ""
    Public Property DatiBeldeno() As String = ""
    'Tutto lo schema Seh
    Public Property PlcVersionSeh() As String = ""
    Public Property FWVersionSeh() As String = ""
    Public Property MIRVersionSeh() As String = ""

    Public Property Inizialized() As Boolean = False

    Public Sub WriteXML(ByVal path As String)
        Dim xRoot As New XmlRootAttribute()
        Dim xOver As New XmlAttributes()
        xOver.XmlRoot = xRoot
        Dim x As New XmlAttributeOverrides()
        ' The override is registered for SystemInfo itself. The serializer below is built from the
        ' runtime type, which matches that registration only when the object is exactly a
        ' SystemInfo.
        x.Add(GetType(SystemInfo), xOver)
        Dim xSerializer As New XmlSerializer(Me.GetType, x)
        Dim ns As New XmlSerializerNamespaces()
        ' File.Create replaces any existing file at the path. The Finally block then closes the
        ' stream even if serialization throws, so the file handle is not left open.
        Dim stream As FileStream = File.Create(path)
        Try
            ' A UTF8Encoding made with the parameterless constructor writes no byte order mark at
            ' the start of the file.
            xSerializer.Serialize(New StreamWriter(stream, New System.Text.UTF8Encoding()), Me, ns)
        Finally
            stream.Close()
        End Try
    End Sub

End Class
