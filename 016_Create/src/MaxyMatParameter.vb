''' <summary>
''' Holds one set of MaxiMat settings (six numeric dimensions, several text values) and a flag
''' telling whether they came from disk. The constructor reads the first row of a MaxiMat table from
''' Settings\MaxiMat.xml under PathSettings. Save writes the current values back to the same path as
''' a one-row table. If the file is absent, the instance keeps default values (Nothing for text, 0
''' for numbers) until the caller sets them.
''' </summary>
Public Class MaxyMatParameter
    Private _Mode As String
    Private _Ow As Double
    Private _Oh As Double
    Private _Ew As Double
    Private _Eh As Double
    Private _Bw As Double
    Private _Bh As Double
    Private _ET As String
    Private _OT As String
    Private _BT As String
    Private _Parts As String
    Private _Division As String
    ''' <summary>
    ''' True only after the constructor has found and fully read the settings file, so callers can
    ''' decide whether to apply their own defaults.
    ''' </summary>
    Private _FileFound As Boolean

    Public Property Mode() As String
        Get
            Mode = _Mode
        End Get
        Set(ByVal value As String)
            _Mode = value
        End Set
    End Property
    Public Property Ow As Double
        Get
            Return _Ow
        End Get
        Set(value As Double)
            _Ow = value
        End Set
    End Property

    Public Property Oh As Double
        Get
            Return _Oh
        End Get
        Set(value As Double)
            _Oh = value
        End Set
    End Property
    Public Property Ew As Double
        Get
            Return _Ew
        End Get
        Set(value As Double)
            _Ew = value
        End Set
    End Property
    Public Property Eh As Double
        Get
            Return _Eh
        End Get
        Set(value As Double)
            _Eh = value
        End Set
    End Property
    Public Property Bw As Double
        Get
            Return _Bw
        End Get
        Set(value As Double)
            _Bw = value
        End Set
    End Property
    Public Property Bh As Double
        Get
            Return _Bh
        End Get
        Set(value As Double)
            _Bh = value
        End Set
    End Property
    Public Property ET As String
        Get
            Return _ET
        End Get
        Set(value As String)
            _ET = value
        End Set
    End Property
    Public Property OT As String
        Get
            Return _OT
        End Get
        Set(value As String)
            _OT = value
        End Set
    End Property
    Public Property BT As String
        Get
            Return _BT
        End Get
        Set(value As String)
            _BT = value
        End Set
    End Property
    Public Property Parts As String
        Get
            Return _Parts
        End Get
        Set(value As String)
            _Parts = value
        End Set
    End Property
    Public Property Division As String
        Get
            Return _Division
        End Get
        Set(value As String)
            _Division = value
        End Set
    End Property
    Public Property FileFound As Boolean
        Get
            Return _FileFound
        End Get
        Set(value As Boolean)
            _FileFound = value
        End Set
    End Property

    Public Sub New()
        Me.FileFound = False
        If IO.File.Exists(PathSettings & "\Settings\MaxiMat.xml") Then
            Dim DS As New DataSet
            ' The file must hold a MaxiMat table with at least one row and every column read
            ' below; only row 0 is used, so extra rows are ignored.
            DS.ReadXml(PathSettings & "\Settings\MaxiMat.xml")
            Me.Mode = DS.Tables("MaxiMat").Rows(0)("Mode")
            ' Val reads the leading number and skips leading spaces, so the " 12.5" written by Str
            ' in Save comes back as 12.5; text with no leading number gives 0.
            Me.Ow = Val(DS.Tables("MaxiMat").Rows(0)("Ow"))
            Me.Oh = Val(DS.Tables("MaxiMat").Rows(0)("Oh"))
            Me.Ew = Val(DS.Tables("MaxiMat").Rows(0)("Ew"))
            Me.Eh = Val(DS.Tables("MaxiMat").Rows(0)("Eh"))
            Me.Bw = Val(DS.Tables("MaxiMat").Rows(0)("Bw"))
            Me.Bh = Val(DS.Tables("MaxiMat").Rows(0)("Bh"))
            Me.ET = DS.Tables("MaxiMat").Rows(0)("ET")
            Me.OT = DS.Tables("MaxiMat").Rows(0)("OT")
            Me.BT = DS.Tables("MaxiMat").Rows(0)("BT")
            Me.Parts = DS.Tables("MaxiMat").Rows(0)("Parts")
            Me.Division = DS.Tables("MaxiMat").Rows(0)("Division")
            ' Set last, so it becomes True only when every column was read without throwing.
            Me.FileFound = True
        Else
            Me.FileFound = False
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the whole document and overwrites the file, so anything else in an existing
    ''' MaxiMat.xml is lost; column order differs from the properties but reading is by name.
    ''' </summary>
    Public Sub Save()
        Dim DS As New DataSet
        DS.Tables.Add("MaxiMat")
        DS.Tables("MaxiMat").Columns.Add("Mode")
        DS.Tables("MaxiMat").Columns.Add("Ow")
        DS.Tables("MaxiMat").Columns.Add("Ew")
        DS.Tables("MaxiMat").Columns.Add("Eh")
        DS.Tables("MaxiMat").Columns.Add("Oh")
        DS.Tables("MaxiMat").Columns.Add("Bw")
        DS.Tables("MaxiMat").Columns.Add("Bh")
        DS.Tables("MaxiMat").Columns.Add("ET")
        DS.Tables("MaxiMat").Columns.Add("OT")
        DS.Tables("MaxiMat").Columns.Add("BT")
        DS.Tables("MaxiMat").Columns.Add("Parts")
        DS.Tables("MaxiMat").Columns.Add("Division")
        'Save File
        DS.Tables("MaxiMat").Rows.Add()
        ' Nothing becomes an empty string, so each text column gets a value the constructor can
        ' assign back to a String property.
        DS.Tables("MaxiMat").Rows(0)("Mode") = If(Me.Mode, "")
        ' Str always writes a period as decimal separator and prefixes non-negative numbers with a
        ' space (12.5 gives " 12.5"), which Val parses the same way whatever the current culture.
        DS.Tables("MaxiMat").Rows(0)("Ow") = Str(Me.Ow)
        DS.Tables("MaxiMat").Rows(0)("Ew") = Str(Me.Ew)
        DS.Tables("MaxiMat").Rows(0)("Eh") = Str(Me.Eh)
        DS.Tables("MaxiMat").Rows(0)("Oh") = Str(Me.Oh)
        DS.Tables("MaxiMat").Rows(0)("Bw") = Str(Me.Bw)
        DS.Tables("MaxiMat").Rows(0)("Bh") = Str(Me.Bh)
        DS.Tables("MaxiMat").Rows(0)("ET") = If(Me.ET, "")
        DS.Tables("MaxiMat").Rows(0)("OT") = If(Me.OT, "")
        DS.Tables("MaxiMat").Rows(0)("BT") = If(Me.BT, "")
        DS.Tables("MaxiMat").Rows(0)("Parts") = If(Me.Parts, "")
        DS.Tables("MaxiMat").Rows(0)("Division") = If(Me.Division, "")
        DS.WriteXml(PathSettings & "\Settings\MaxiMat.xml")
    End Sub
End Class
