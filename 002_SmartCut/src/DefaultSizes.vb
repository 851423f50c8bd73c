''' <summary>
''' One default sheet size. The size properties take and return strings over Double fields, so a
''' non-numeric size string throws an InvalidCastException when assigned.
''' </summary>
Public Class DefaultSizes
    Public Description As String
    Public SizeX As Double
    Public SizeY As Double
    Public Um As String
    Public IsDefault As String 'maybe True/False
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Every argument is a string; SizeXval and SizeYVal are converted to Double here and must be
    ''' numeric.
    ''' </summary>
    Public Sub New(ByVal DescVal As String, ByVal SizeXval As String, ByVal SizeYVal As String, ByVal umVal As String, ByVal IsDefautltVal As String)
        Description = DescVal
        SizeX = SizeXval
        SizeY = SizeYVal
        Um = umVal
        IsDefault = IsDefautltVal
    End Sub
    Public Property DescritpionProperty() As String
        Get
            Return Description
        End Get

        Set(ByVal Value As String)
            Description = Value
        End Set
    End Property

    Public Property SizeXProperty() As String
        Get
            Return SizeX
        End Get

        Set(ByVal Value As String)
            SizeX = Value
        End Set
    End Property

    Public Property SizeYProperty() As String
        Get
            Return SizeY
        End Get

        Set(ByVal Value As String)
            SizeY = Value
        End Set
    End Property
    Public Property UmProperty() As String
        Get
            Return Um
        End Get

        Set(ByVal Value As String)
            Um = Value
        End Set
    End Property

    Public Property IsDefaultPropety() As String
        Get
            Return IsDefault
        End Get

        Set(ByVal Value As String)
            IsDefault = Value
        End Set
    End Property
End Class
