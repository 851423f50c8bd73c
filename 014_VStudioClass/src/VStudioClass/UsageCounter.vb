Imports System.IO

Namespace VStudioClass
''' <summary>
''' One record per data line of the usage log, in the file's column order. Counters are Long, so
''' every numeric column must hold an integral value that fits in 64 bits.
''' </summary>
Public Class UsageCounter

    ''' <summary>
    ''' Holds column 0 of a log line as raw text. A new instance leaves it Nothing until
    ''' LoadFromFile or a caller sets it.
    ''' </summary>
    Private _Data As String

    ''' <summary>
    ''' The property has no access modifier, so it is Public, like every property in this class. The
    ''' setter stores any string, including Nothing, without checking it.
    ''' </summary>
    Property Data() As String
        Set(ByVal value As String)
            _Data = value
        End Set
        Get
            Return _Data
        End Get
    End Property

    ''' <summary>
    ''' Backing field for column 1. Like every Long field in this class, it is 0 on a new instance
    ''' until something assigns it.
    ''' </summary>
    Private _Pieces As Long

    ''' <summary>
    ''' Filled from column 1 of each data line. The setter accepts any Long, including negative
    ''' values, so any range rule depends only on what the log writes.
    ''' </summary>
    Property Pieces() As Long
        Set(ByVal value As Long)
            _Pieces = value
        End Set
        Get
            Return _Pieces
        End Get
    End Property

    ''' <summary>
    ''' Backing field for column 2. CLng copies the value as written, with no scaling or unit
    ''' conversion.
    ''' </summary>
    Private _CuttingTime As Long

    Property CuttingTime() As Long
        Set(ByVal value As Long)
            _CuttingTime = value
        End Set
        Get
            Return _CuttingTime
        End Get
    End Property

    ''' <summary>
    ''' Backing field for column 3, the first of two H columns.
    ''' </summary>
    Private _XYSpaceH1 As Long

    Property XYSpaceH1() As Long
        Set(ByVal value As Long)
            _XYSpaceH1 = value
        End Set
        Get
            Return _XYSpaceH1
        End Get
    End Property

    ''' <summary>
    ''' Backing field for column 4, read right after XYSpaceH1.
    ''' </summary>
    Private _XYSpaceH2 As Long

    Property XYSpaceH2() As Long
        Set(ByVal value As Long)
            _XYSpaceH2 = value
        End Set
        Get
            Return _XYSpaceH2
        End Get
    End Property

    ''' <summary>
    ''' Backing field for column 5, the first of the seven G0 space fields. Y, Z and W follow in
    ''' columns 6, 7 and 8.
    ''' </summary>
    Private _XG0Space As Long

    Property XG0Space() As Long
        Set(ByVal value As Long)
            _XG0Space = value
        End Set
        Get
            Return _XG0Space
        End Get
    End Property

    Private _YG0Space As Long

    Property YG0Space() As Long
        Set(ByVal value As Long)
            _YG0Space = value
        End Set
        Get
            Return _YG0Space
        End Get
    End Property

    Private _ZG0Space As Long

    Property ZG0Space() As Long
        Set(ByVal value As Long)
            _ZG0Space = value
        End Set
        Get
            Return _ZG0Space
        End Get
    End Property
    ''' <summary>
    ''' Backing field for column 8, the last of the G0 fields that are read in declaration order.
    ''' </summary>
    Private _WG0Space As Long

    Property WG0Space() As Long
        Set(ByVal value As Long)
            _WG0Space = value
        End Set
        Get
            Return _WG0Space
        End Get
    End Property
    ''' <summary>
    ''' Backing field for VG0Space. LoadFromFile reads it from column 10, after UG0Space, even
    ''' though it is declared before UG0Space.
    ''' </summary>
    Private _VG0Space As Long

    Property VG0Space() As Long
        Set(ByVal value As Long)
            _VG0Space = value
        End Set
        Get
            Return _VG0Space
        End Get
    End Property
    ''' <summary>
    ''' Backing field for UG0Space, read from column 9. Changing the order of the V and U reads in
    ''' LoadFromFile changes which column each value comes from.
    ''' </summary>
    Private _UG0Space As Long

    Property UG0Space() As Long
        Set(ByVal value As Long)
            _UG0Space = value
        End Set
        Get
            Return _UG0Space
        End Get
    End Property
    ''' <summary>
    ''' Backing field for column 11, the last G0 field before the valve counters start.
    ''' </summary>
    Private _CG0Space As Long

    Property CG0Space() As Long
        Set(ByVal value As Long)
            _CG0Space = value
        End Set
        Get
            Return _CG0Space
        End Get
    End Property
    ''' <summary>
    ''' First of the 32 valve counter fields. Each one is set only from its fixed column, and
    ''' nothing here adds to it or resets it after loading.
    ''' </summary>
    Private _YV1Counter As Long

    ''' <summary>
    ''' YV1Counter is read from column 12. For YVk the column is 11 + k, so this is 11 + 1.
    ''' </summary>
    Property YV1Counter() As Long
        Set(ByVal value As Long)
            _YV1Counter = value
        End Set
        Get
            Return _YV1Counter
        End Get
    End Property
    Private _YV2Counter As Long

    Property YV2Counter() As Long
        Set(ByVal value As Long)
            _YV2Counter = value
        End Set
        Get
            Return _YV2Counter
        End Get
    End Property
    Private _YV3Counter As Long

    Property YV3Counter() As Long
        Set(ByVal value As Long)
            _YV3Counter = value
        End Set
        Get
            Return _YV3Counter
        End Get
    End Property
    Private _YV4Counter As Long

    Property YV4Counter() As Long
        Set(ByVal value As Long)
            _YV4Counter = value
        End Set
        Get
            Return _YV4Counter
        End Get
    End Property
    Private _YV5Counter As Long

    Property YV5Counter() As Long
        Set(ByVal value As Long)
            _YV5Counter = value
        End Set
        Get
            Return _YV5Counter
        End Get
    End Property
    Private _YV6Counter As Long

    Property YV6Counter() As Long
        Set(ByVal value As Long)
            _YV6Counter = value
        End Set
        Get
            Return _YV6Counter
        End Get
    End Property
    Private _YV7Counter As Long

    Property YV7Counter() As Long
        Set(ByVal value As Long)
            _YV7Counter = value
        End Set
        Get
            Return _YV7Counter
        End Get
    End Property
    Private _YV8Counter As Long

    Property YV8Counter() As Long
        Set(ByVal value As Long)
            _YV8Counter = value
        End Set
        Get
            Return _YV8Counter
        End Get
    End Property
    Private _YV9Counter As Long

    Property YV9Counter() As Long
        Set(ByVal value As Long)
            _YV9Counter = value
        End Set
        Get
            Return _YV9Counter
        End Get
    End Property
    Private _YV10Counter As Long

    Property YV10Counter() As Long
        Set(ByVal value As Long)
            _YV10Counter = value
        End Set
        Get
            Return _YV10Counter
        End Get
    End Property
    Private _YV11Counter As Long

    Property YV11Counter() As Long
        Set(ByVal value As Long)
            _YV11Counter = value
        End Set
        Get
            Return _YV11Counter
        End Get
    End Property
    Private _YV12Counter As Long

    Property YV12Counter() As Long
        Set(ByVal value As Long)
            _YV12Counter = value
        End Set
        Get
            Return _YV12Counter
        End Get
    End Property
    Private _YV13Counter As Long

    Property YV13Counter() As Long
        Set(ByVal value As Long)
            _YV13Counter = value
        End Set
        Get
            Return _YV13Counter
        End Get
    End Property
    Private _YV14Counter As Long

    Property YV14Counter() As Long
        Set(ByVal value As Long)
            _YV14Counter = value
        End Set
        Get
            Return _YV14Counter
        End Get
    End Property
    Private _YV15Counter As Long

    Property YV15Counter() As Long
        Set(ByVal value As Long)
            _YV15Counter = value
        End Set
        Get
            Return _YV15Counter
        End Get
    End Property
    Private _YV16Counter As Long

    Property YV16Counter() As Long
        Set(ByVal value As Long)
            _YV16Counter = value
        End Set
        Get
            Return _YV16Counter
        End Get
    End Property
    ''' <summary>
    ''' YV17Counter is read from column 28, which is 11 + 17 under the same rule.
    ''' </summary>
    Private _YV17Counter As Long

    Property YV17Counter() As Long
        Set(ByVal value As Long)
            _YV17Counter = value
        End Set
        Get
            Return _YV17Counter
        End Get
    End Property
    Private _YV18Counter As Long

    Property YV18Counter() As Long
        Set(ByVal value As Long)
            _YV18Counter = value
        End Set
        Get
            Return _YV18Counter
        End Get
    End Property
    Private _YV19Counter As Long

    Property YV19Counter() As Long
        Set(ByVal value As Long)
            _YV19Counter = value
        End Set
        Get
            Return _YV19Counter
        End Get
    End Property
    Private _YV20Counter As Long

    Property YV20Counter() As Long
        Set(ByVal value As Long)
            _YV20Counter = value
        End Set
        Get
            Return _YV20Counter
        End Get
    End Property
    Private _YV21Counter As Long

    Property YV21Counter() As Long
        Set(ByVal value As Long)
            _YV21Counter = value
        End Set
        Get
            Return _YV21Counter
        End Get
    End Property
    Private _YV22Counter As Long

    Property YV22Counter() As Long
        Set(ByVal value As Long)
            _YV22Counter = value
        End Set
        Get
            Return _YV22Counter
        End Get
    End Property
    Private _YV23Counter As Long

    Property YV23Counter() As Long
        Set(ByVal value As Long)
            _YV23Counter = value
        End Set
        Get
            Return _YV23Counter
        End Get
    End Property
    Private _YV24Counter As Long

    Property YV24Counter() As Long
        Set(ByVal value As Long)
            _YV24Counter = value
        End Set
        Get
            Return _YV24Counter
        End Get
    End Property
    Private _YV25Counter As Long

    Property YV25Counter() As Long
        Set(ByVal value As Long)
            _YV25Counter = value
        End Set
        Get
            Return _YV25Counter
        End Get
    End Property
    Private _YV26Counter As Long

    Property YV26Counter() As Long
        Set(ByVal value As Long)
            _YV26Counter = value
        End Set
        Get
            Return _YV26Counter
        End Get
    End Property
    Private _YV27Counter As Long

    Property YV27Counter() As Long
        Set(ByVal value As Long)
            _YV27Counter = value
        End Set
        Get
            Return _YV27Counter
        End Get
    End Property
    Private _YV28Counter As Long

    Property YV28Counter() As Long
        Set(ByVal value As Long)
            _YV28Counter = value
        End Set
        Get
            Return _YV28Counter
        End Get
    End Property
    Private _YV29Counter As Long

    Property YV29Counter() As Long
        Set(ByVal value As Long)
            _YV29Counter = value
        End Set
        Get
            Return _YV29Counter
        End Get
    End Property
    Private _YV30Counter As Long

    Property YV30Counter() As Long
        Set(ByVal value As Long)
            _YV30Counter = value
        End Set
        Get
            Return _YV30Counter
        End Get
    End Property
    Private _YV31Counter As Long

    Property YV31Counter() As Long
        Set(ByVal value As Long)
            _YV31Counter = value
        End Set
        Get
            Return _YV31Counter
        End Get
    End Property
    ''' <summary>
    ''' YV32Counter is the last counter, read from column 43. That column sets the minimum field
    ''' count of each line.
    ''' </summary>
    Private _YV32Counter As Long

    Property YV32Counter() As Long
        Set(ByVal value As Long)
            _YV32Counter = value
        End Set
        Get
            Return _YV32Counter
        End Get
    End Property

    ''' <summary>
    ''' Reads the whole file into memory and returns one record per line after the header, with the
    ''' last line of the file first. A missing or unreadable file throws from ReadAllLines, and no
    ''' list is returned.
    ''' </summary>
    Public Shared Function LoadFromFile(ByVal FileName As String) As List(Of UsageCounter)
        ' Records are added here in file order. The list is reversed only at the end, once every
        ' line has parsed.
        Dim lu As New List(Of UsageCounter)
        ' This variable is reused across iterations but gets a new object at the top of each pass
        ' through the loop.
        Dim UC As UsageCounter
        ' An empty file or a header-only file gives an empty list, because the loop below never
        ' runs.
        Dim righe As String() = IO.File.ReadAllLines(FileName)
        ' This array is overwritten by every Split. Each line's fields are read only within its
        ' own iteration.
        Dim segs As String()

        ' Starts at 1 so the header line is never parsed. Without a header, the first data row
        ' would be dropped silently.
        For i As Integer = 1 To righe.Count - 1
            ' A fresh instance is needed for each line because the list stores references. Reusing
            ' one object would make every entry show the last line's values.
            UC = New UsageCounter
            ' This is a plain split with no quoting, so a comma inside a field shifts every later
            ' column. A blank line, including a trailing empty line, gives a single field. Then
            ' segs(1) throws IndexOutOfRangeException and the whole load fails.
            segs = righe(i).Split(","c)

            ' Data is kept as raw text and never parsed, so any format is accepted here.
            UC.Data = segs(0)
            ' CLng parses with the current culture and throws InvalidCastException on empty or
            ' non-numeric text. Fractional text is rounded to even, so "2.5" becomes 2 and "3.5"
            ' becomes 4.
            UC.Pieces = CLng(segs(1))
            ' Besides InvalidCastException, a number outside the Long range throws
            ' OverflowException. Either exception ends the whole load, not just this line.
            UC.CuttingTime = CLng(segs(2))
            ' Column 3 fills XYSpaceH1. For a line "x,4,90,7,...", XYSpaceH1 becomes 7.
            UC.XYSpaceH1 = CLng(segs(3))
            UC.XYSpaceH2 = CLng(segs(4))
            ' Columns 5 through 8 are read into the X, Y, Z and W G0 fields, in that order.
            UC.XG0Space = CLng(segs(5))
            UC.YG0Space = CLng(segs(6))
            UC.ZG0Space = CLng(segs(7))
            UC.WG0Space = CLng(segs(8))
            ' Column 9 goes to UG0Space and column 10 to VG0Space. This is the reverse of their
            ' declaration order.
            UC.UG0Space = CLng(segs(9))
            UC.VG0Space = CLng(segs(10))
            ' Column 11 fills CG0Space. It is the last fixed column before the 32 positional valve
            ' counters.
            UC.CG0Space = CLng(segs(11))
            ' The valve counters are positional. YVk is read from column 11+k, so YV1 is column 12
            ' and YV32 is column 43. Each line needs at least 44 fields, and any fields after that
            ' are ignored.
            UC.YV1Counter = CLng(segs(12))
            ' The same rule gives column 13 for YV2Counter, which is 11 + 2. Adding a column
            ' before column 12 would shift every counter below.
            UC.YV2Counter = CLng(segs(13))
            UC.YV3Counter = CLng(segs(14))
            UC.YV4Counter = CLng(segs(15))
            UC.YV5Counter = CLng(segs(16))
            UC.YV6Counter = CLng(segs(17))
            UC.YV7Counter = CLng(segs(18))
            UC.YV8Counter = CLng(segs(19))
            UC.YV9Counter = CLng(segs(20))
            UC.YV10Counter = CLng(segs(21))
            UC.YV11Counter = CLng(segs(22))
            UC.YV12Counter = CLng(segs(23))
            UC.YV13Counter = CLng(segs(24))
            UC.YV14Counter = CLng(segs(25))
            UC.YV15Counter = CLng(segs(26))
            ' YV16Counter comes from column 27. This is 11 + 16, roughly halfway through the
            ' counter block.
            UC.YV16Counter = CLng(segs(27))
            UC.YV17Counter = CLng(segs(28))
            UC.YV18Counter = CLng(segs(29))
            UC.YV19Counter = CLng(segs(30))
            UC.YV20Counter = CLng(segs(31))
            UC.YV21Counter = CLng(segs(32))
            UC.YV22Counter = CLng(segs(33))
            UC.YV23Counter = CLng(segs(34))
            UC.YV24Counter = CLng(segs(35))
            UC.YV25Counter = CLng(segs(36))
            UC.YV26Counter = CLng(segs(37))
            UC.YV27Counter = CLng(segs(38))
            UC.YV28Counter = CLng(segs(39))
            UC.YV29Counter = CLng(segs(40))
            UC.YV30Counter = CLng(segs(41))
            UC.YV31Counter = CLng(segs(42))
            ' This is the highest index read. A line with only 43 fields throws here, after the
            ' earlier properties of this object have been set. The partly filled object is then
            ' dropped, because the exception leaves the method.
            UC.YV32Counter = CLng(segs(43))

            ' A record reaches the list only after all 44 fields have converted. Because any
            ' exception stops the whole call, a partial list is never returned.
            lu.Add(UC)
        Next

        ' Reverses the file order in place, so callers get the rows newest first. The log must
        ' append new rows at the end for this to hold.
        lu.Reverse()
        ' For example, a header followed by rows A, B and C returns C, B, A. Index 0 is therefore
        ' the file's last data line, and the header never appears.
        Return lu
    End Function

End Class
End Namespace
