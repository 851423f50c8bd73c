' Holds the data for a rectangular design (width, height, unit text, notes, file path, and its
' lists of elements and floats), plus a class for preset sizes. Neither class computes anything:
' each property reads or writes its backing field directly, so the lists and the canvas are shared
' by reference with any caller that gets or sets them. A new Passepartout starts as a box, with
' the float and face-down flags off and an empty path. Notes and unit stay Nothing until they are
' set. DefaultSizes stores its sizes as Doubles but takes and returns them as Strings through
' Visual Basic's implicit conversion.
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows

Public Class Passepartout
    Private _W As Double   'Larghezza
    Private _H As Double    'Altezza
    ''' <summary>
    ''' The list is created with the instance, so callers can add to it at once; the setter replaces
    ''' the whole list rather than merging into it.
    ''' </summary>
    Private _PassElements As New List(Of PassElement)
    Private _MyCanvas As Canvas
    Private _Notes As String
    Private _Path As String
    Private _UM As String

    Private _isBox As Boolean = True
    Public Property isBox() As Boolean
        Get
            Return _isBox
        End Get
        Set(ByVal value As Boolean)
            _isBox = value
        End Set
    End Property
    ''' <summary>
    ''' Created empty with the instance, like PassElements, and replaced as a whole by the setter.
    ''' </summary>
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

    Private _FaceDownCut As Boolean = False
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

    ''' <summary>
    ''' Arguments come in width-then-height order, although the fields are assigned the other way
    ''' round.
    ''' </summary>
    Public Sub New(WVal As Double, HVal As Double)
        _H = HVal
        _W = WVal
        _Path = ""
    End Sub


    Public Property Width() As Double
        Get
            Return _W
        End Get
        Set(ByVal value As Double)
            _W = value
        End Set
    End Property

    Public Property Height() As Double
        Get
            Return _H
        End Get
        Set(ByVal value As Double)
            _H = value
        End Set
    End Property

    Public Property MyCanvas() As Canvas
        Get
            Return _MyCanvas
        End Get
        Set(ByVal value As Canvas)
            _MyCanvas = value
        End Set
    End Property

    Public Property PassElements() As List(Of PassElement)
        Get
            Return _PassElements
        End Get
        Set(ByVal value As List(Of PassElement))
            _PassElements = value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _Notes
        End Get
        Set(ByVal value As String)
            _Notes = value
        End Set
    End Property

    Public Property UnitOfMeasure() As String
        Get
            Return _UM
        End Get
        Set(ByVal value As String)
            _UM = value
        End Set
    End Property

    Public Property Path() As String
        Get
            Return _Path
        End Get
        Set(ByVal value As String)
            _Path = value
        End Set
    End Property

End Class

Public Class DefaultSizes
    Public Description As String
    Public SizeX As Double
    Public SizeY As Double
    Public UnitOfMeasure As String
    ''' <summary>
    ''' Kept as text rather than Boolean; nothing in this class interprets its value.
    ''' </summary>
    Public IsDefault As String

    ''' <summary>
    ''' Leaves both sizes at 0 and all strings Nothing, for callers that fill the public fields
    ''' afterwards.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' The size strings are converted to Double using the current culture, so "12.5" becomes 12.5
    ''' where the decimal separator is a dot. Text that is not a number throws InvalidCastException.
    ''' </summary>
    Public Sub New(DescVal As String, SizeXval As String, SizeYVal As String, umVal As String, IsDefautltVal As String)
        Description = DescVal
        SizeX = SizeXval
        SizeY = SizeYVal
        UnitOfMeasure = umVal
        IsDefault = IsDefautltVal
    End Sub

    Public Property DescritpionProperty() As String
        Get
            Return Description
        End Get
        Set(ByVal value As String)
            Description = value
        End Set
    End Property

    ''' <summary>
    ''' The getter turns the stored Double back into culture-formatted text, so 12.5 may read
    ''' "12,5". The setter parses its text the same way the constructor does.
    ''' </summary>
    Public Property SizeXProperty() As String
        Get
            Return SizeX
        End Get
        Set(ByVal value As String)
            SizeX = value
        End Set
    End Property

    Public Property SizeYProperty() As String
        Get
            Return SizeY
        End Get
        Set(ByVal value As String)
            SizeY = value
        End Set
    End Property

    Public Property UmProperty() As String
        Get
            Return UnitOfMeasure
        End Get
        Set(ByVal value As String)
            UnitOfMeasure = value
        End Set
    End Property

    Public Property IsDefaultPropety() As String
        Get
            Return IsDefault
        End Get
        Set(ByVal value As String)
            IsDefault = value
        End Set
    End Property

End Class
