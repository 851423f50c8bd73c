Imports System
Imports System.Windows

Namespace NonAffineTransformDemo
''' <summary>
''' An immutable 3x3 matrix of doubles that maps WPF points by a projective, non-affine transform.
''' It uses the row-vector convention: the point (x, y, 1) multiplies from the left, so the third
''' column gives the perspective divisor. Matrices combine with *, where l * r applies l first and
''' then r. Identity is the neutral starting value.
''' </summary>
Public Structure MatrixNA

    Public Sub New(ByVal m11 As Double, ByVal m12 As Double, ByVal m13 As Double, ByVal m21 As Double, ByVal m22 As Double, ByVal m23 As Double, ByVal m31 As Double, ByVal m32 As Double, ByVal m33 As Double)
        m_m11 = m11
        m_m12 = m12
        m_m13 = m13
        m_m21 = m21
        m_m22 = m22
        m_m23 = m23
        m_m31 = m31
        m_m32 = m32
        m_m33 = m33
    End Sub

    Public ReadOnly Property M11 As Double
        Get
            Return m_m11
        End Get
    End Property

    Public ReadOnly Property M12 As Double
        Get
            Return m_m12
        End Get
    End Property

    Public ReadOnly Property M13 As Double
        Get
            Return m_m13
        End Get
    End Property

    Public ReadOnly Property M21 As Double
        Get
            Return m_m21
        End Get
    End Property

    Public ReadOnly Property M22 As Double
        Get
            Return m_m22
        End Get
    End Property

    Public ReadOnly Property M23 As Double
        Get
            Return m_m23
        End Get
    End Property

    Public ReadOnly Property M31 As Double
        Get
            Return m_m31
        End Get
    End Property

    Public ReadOnly Property M32 As Double
        Get
            Return m_m32
        End Get
    End Property

    Public ReadOnly Property M33 As Double
        Get
            Return m_m33
        End Get
    End Property
    Shared ReadOnly Property Identity() As MatrixNA
        Get
            Return New MatrixNA(1, 0, 0, _
            0, 1, 0, _
            0, 0, 1)
        End Get
    End Property

    ''' <summary>
    ''' A standard row-by-column product. It is not commutative, so operand order decides which
    ''' transform applies first.
    ''' </summary>
    Shared Operator *(ByVal l As MatrixNA, ByVal r As MatrixNA) As MatrixNA
        Return New MatrixNA( _
        l.M11 * r.M11 + l.M12 * r.M21 + l.M13 * r.M31, _
        l.M11 * r.M12 + l.M12 * r.M22 + l.M13 * r.M32, _
        l.M11 * r.M13 + l.M12 * r.M23 + l.M13 * r.M33, _
        l.M21 * r.M11 + l.M22 * r.M21 + l.M23 * r.M31, _
        l.M21 * r.M12 + l.M22 * r.M22 + l.M23 * r.M32, _
        l.M21 * r.M13 + l.M22 * r.M23 + l.M23 * r.M33, _
        l.M31 * r.M11 + l.M32 * r.M21 + l.M33 * r.M31, _
        l.M31 * r.M12 + l.M32 * r.M22 + l.M33 * r.M32, _
        l.M31 * r.M13 + l.M32 * r.M23 + l.M33 * r.M33)
    End Operator

    ''' <summary>
    ''' Divides both mapped coordinates by w, the third column dotted with (x, y, 1). For example,
    ''' with Identity except M13 = 0.5, the point (2,0) gives w = 2 and maps to (1,0). A w of zero
    ''' yields infinite or NaN coordinates.
    ''' </summary>
    Public Function Transform(ByVal pt As Windows.Point) As Windows.Point
        Dim w As Double = m_m13 * pt.X + m_m23 * pt.Y + m_m33
        Return New Windows.Point((m_m11 * pt.X + m_m21 * pt.Y + m_m31) / w, (m_m12 * pt.X + m_m22 * pt.Y + Me.M32) / w)
    End Function


    ''' <summary>
    ''' Set only by the constructor. A default-constructed MatrixNA is all zeros, not Identity, so
    ''' Transform on it divides by zero.
    ''' </summary>
    Private m_m11 As Double
    Private m_m12 As Double
    Private m_m13 As Double
    Private m_m21 As Double
    Private m_m22 As Double
    Private m_m23 As Double
    Private m_m31 As Double
    Private m_m32 As Double
    Private m_m33 As Double
End Structure

End Namespace
