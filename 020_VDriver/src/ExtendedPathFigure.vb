' Wraps a WPF PathFigure together with a set of per-path values (speeds, blade-up angle, bottom
' offset, overcut, tool code and an offset string), so the geometry and its settings travel as one
' object. The constructor creates an empty PathFigure, so Pf on a new instance is never Nothing
' unless a caller assigns Nothing. Every other value starts at zero or Nothing until it is set.
Imports System.Windows.Media

Public Class ExtendedPathFigure
    ''' <summary>
    ''' Callers that append segments through Pf change this same instance; assigning Pf replaces the
    ''' whole figure.
    ''' </summary>
    Private _Pf As PathFigure
    Private _Speed As Double

    Private _RotationSpeed As Double
    Private _BreakthroughSpeed As Double
    Private _BladeUpAngle As Double


    Private _BottomOffset As Double
    Private _Overcut As Double

    Private _Toolcode As String
    ''' <summary>
    ''' Kept as text, unlike the Double offsets, so any parsing is left to whoever reads it.
    ''' </summary>
    Private _OffsetQuotaAria As String

    Public Property Pf() As PathFigure
        Get
            Return _Pf
        End Get
        Set(ByVal value As PathFigure)
            _Pf = value
        End Set
    End Property

    Public Property Speed() As Double
        Get
            Return _Speed
        End Get
        Set(ByVal value As Double)
            _Speed = value
        End Set
    End Property

    Public Property RotationSpeed() As Double
        Get
            Return _RotationSpeed
        End Get
        Set(ByVal value As Double)
            _RotationSpeed = value
        End Set
    End Property


    Public Property BreakthroughSpeed() As Double
        Get
            Return _BreakthroughSpeed
        End Get
        Set(ByVal value As Double)
            _BreakthroughSpeed = value
        End Set
    End Property

    Public Property BladeUpAngle() As Double
        Get
            Return _BladeUpAngle
        End Get
        Set(ByVal value As Double)
            _BladeUpAngle = value
        End Set
    End Property

    Public Property BottomOffset() As Double
        Get
            Return _BottomOffset
        End Get
        Set(ByVal value As Double)
            _BottomOffset = value
        End Set
    End Property

    Public Property Overcut() As Double
        Get
            Return _Overcut
        End Get
        Set(ByVal value As Double)
            _Overcut = value
        End Set
    End Property


    Public Property Toolcode() As String
        Get
            Return _Toolcode
        End Get
        Set(ByVal value As String)
            _Toolcode = value
        End Set
    End Property


    Public Property OffsetQuotaAria() As String
        Get
            Return _OffsetQuotaAria
        End Get
        Set(ByVal value As String)
            _OffsetQuotaAria = value
        End Set
    End Property

    Public Sub New()
        ' Assigned through the property so a new object already holds a figure ready for segments.
        Pf = New PathFigure
    End Sub

End Class
