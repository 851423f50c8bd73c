' Holds the address and port of three TCP endpoints (HPGL, control, monitor) plus a debug flag.
' The values are either set by hand after the empty constructor or loaded from an XML file.
' Loading reads the whole file into a DataSet and takes every value from the first row of its
' TCPServerConfig table, relying on implicit conversion from each cell to String, Integer or
' Boolean.
Imports System.Data

Public Class TCPServerConfig
    Private _IP_HPGL As String
    Private _Port_HPGL As Integer
    Private _IP_Control As String
    Private _Port_Control As Integer
    Private _IP_Monitor As String
    Private _Port_Monitor As Integer
    Private _Debug_Mode As Boolean

    Public Property IP_HPGL As String
        Get
            Return _IP_HPGL
        End Get
        Set(value As String)
            _IP_HPGL = value
        End Set
    End Property

    Public Property Port_HPGL As Integer
        Get
            Return _Port_HPGL
        End Get
        Set(value As Integer)
            _Port_HPGL = value
        End Set
    End Property

    Public Property IP_Control As String
        Get
            Return _IP_Control
        End Get
        Set(value As String)
            _IP_Control = value
        End Set
    End Property

    Public Property Port_Control As Integer
        Get
            Return _Port_Control
        End Get
        Set(value As Integer)
            _Port_Control = value
        End Set
    End Property

    Public Property IP_Monitor As String
        Get
            Return _IP_Monitor
        End Get
        Set(value As String)
            _IP_Monitor = value
        End Set
    End Property

    Public Property Port_Monitor As Integer
        Get
            Return _Port_Monitor
        End Get
        Set(value As Integer)
            _Port_Monitor = value
        End Set
    End Property

    Public Property Debug_Mode As Boolean
        Get
            Return _Debug_Mode
        End Get
        Set(value As Boolean)
            _Debug_Mode = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field at its default (Nothing, 0 or False) so the caller can fill the
    ''' properties one by one.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Throws if the file, the table, its first row or any named column is missing, or if a cell
    ''' cannot be converted, for example a Port_HPGL of "abc"; rows after the first are ignored.
    ''' </summary>
    Sub New(path As String)
        Dim VDriver As New DataSet
        VDriver.ReadXml(path)
        Me.IP_HPGL = VDriver.Tables("TCPServerConfig").Rows(0)("IP_HPGL")
        Me.Port_HPGL = VDriver.Tables("TCPServerConfig").Rows(0)("Port_HPGL")
        Me.IP_Control = VDriver.Tables("TCPServerConfig").Rows(0)("IP_Control")
        Me.Port_Control = VDriver.Tables("TCPServerConfig").Rows(0)("Port_Control")
        Me.IP_Monitor = VDriver.Tables("TCPServerConfig").Rows(0)("IP_Monitor")
        Me.Port_Monitor = VDriver.Tables("TCPServerConfig").Rows(0)("Port_Monitor")
        Me.Debug_Mode = VDriver.Tables("TCPServerConfig").Rows(0)("Debug_Mode")
    End Sub

End Class
