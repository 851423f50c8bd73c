' A 3x3 matrix for projective (non-affine) mapping of 2D points, treating each point as the row
' vector (x, y, 1). The nine entries are read-only once built, matrices combine with the *
' operator, and Transform maps a point and divides by the homogeneous w term, so non-zero M13 or
' M23 values give perspective-style distortion.
Namespace NonAffineTransformDemo
    Public Structure MatrixNA

        Private m_m11 As Double
        Private m_m12 As Double
        Private m_m13 As Double
        Private m_m21 As Double
        Private m_m22 As Double
        Private m_m23 As Double
        Private m_m31 As Double
        Private m_m32 As Double
        Private m_m33 As Double

        Public Sub New(ByVal m11 As Double, ByVal m12 As Double, ByVal m13 As Double, ByVal m21 As Double, ByVal m22 As Double, ByVal m23 As Double, ByVal m31 As Double, ByVal m32 As Double, ByVal m33 As Double)
            ' Assigning a fresh default value first sets every field to zero, and then the nine
            ' entries are copied in.
            Me = New MatrixNA()
            Me.m_m11 = m11
            Me.m_m12 = m12
            Me.m_m13 = m13
            Me.m_m21 = m21
            Me.m_m22 = m22
            Me.m_m23 = m23
            Me.m_m31 = m31
            Me.m_m32 = m32
            Me.m_m33 = m33
        End Sub

        Public ReadOnly Property M11() As Double
            Get
                Return Me.m_m11
            End Get
        End Property

        Public ReadOnly Property M12() As Double
            Get
                Return Me.m_m12
            End Get
        End Property

        Public ReadOnly Property M13() As Double
            Get
                Return Me.m_m13
            End Get
        End Property

        Public ReadOnly Property M21() As Double
            Get
                Return Me.m_m21
            End Get
        End Property

        Public ReadOnly Property M22() As Double
            Get
                Return Me.m_m22
            End Get
        End Property

        Public ReadOnly Property M23() As Double
            Get
                Return Me.m_m23
            End Get
        End Property

        Public ReadOnly Property M31() As Double
            Get
                Return Me.m_m31
            End Get
        End Property

        Public ReadOnly Property M32() As Double
            Get
                Return Me.m_m32
            End Get
        End Property

        Public ReadOnly Property M33() As Double
            Get
                Return Me.m_m33
            End Get
        End Property

        Public Shared ReadOnly Property Identity() As MatrixNA
            Get
                Return New MatrixNA(1, 0, 0, 0, 1, 0, 0, 0, 1)
            End Get
        End Property

        ''' <summary>
        ''' Row-by-column product of l and r; because points are multiplied as row vectors on the
        ''' left, the result maps a point through l first and then through r.
        ''' </summary>
        Public Shared Operator *(ByVal l As MatrixNA, ByVal r As MatrixNA) As MatrixNA
            Return New MatrixNA(l.M11 * r.M11 + l.M12 * r.M21 + l.M13 * r.M31, l.M11 * r.M12 + l.M12 * r.M22 + l.M13 * r.M32, l.M11 * r.M13 + l.M12 * r.M23 + l.M13 * r.M33, l.M21 * r.M11 + l.M22 * r.M21 + l.M23 * r.M31, l.M21 * r.M12 + l.M22 * r.M22 + l.M23 * r.M32, l.M21 * r.M13 + l.M22 * r.M23 + l.M23 * r.M33, l.M31 * r.M11 + l.M32 * r.M21 + l.M33 * r.M31, l.M31 * r.M12 + l.M32 * r.M22 + l.M33 * r.M32, l.M31 * r.M13 + l.M32 * r.M23 + l.M33 * r.M33)
        End Operator

        Public Function Transform(ByVal pt As System.Windows.Point) As System.Windows.Point
            ' w is the third component of (x, y, 1) times the matrix; it is 1 for every point when
            ' M13 = M23 = 0 and M33 = 1, which makes the mapping affine.
            Dim w = Me.m_m13 * pt.X + Me.m_m23 * pt.Y + Me.m_m33
            ' Dividing by w projects back to 2D, and a w of zero yields infinite or NaN
            ' coordinates rather than an exception. Example: with M13 = 0.5 and the rest identity,
            ' (2, 0) gives w = 2 and maps to (1, 0).
            Return New System.Windows.Point((Me.m_m11 * pt.X + Me.m_m21 * pt.Y + M31) / w, (Me.m_m12 * pt.X + Me.m_m22 * pt.Y + M32) / w)
        End Function
    End Structure
End Namespace
