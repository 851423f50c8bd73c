' Stores six values and converts them to and from one semicolon-separated string, ordered as the
' properties are declared, with CutType as its integer code.
Namespace VStudioClass
Public Class FloatMat

    Public Property Layer As Integer
    Public Property ProgLayer As Integer
    Public Property Revil As Double
    Public Property CutType As EnumClass.TypeOfCut
    Public Property ToolCode As String
    Public Property ModeGlobalBounds As Boolean
    Public Sub New()

    End Sub

    Public Sub New(s As String)
        Dim xx() As String = s.Split(";"c)
        Layer = CInt(xx(0))
        ProgLayer = CInt(xx(1))
        Revil = Val(xx(2))
        CutType = CType(CInt(xx(3)), EnumClass.TypeOfCut)
        ToolCode = xx(4)
        ModeGlobalBounds = CBool(xx(5))
    End Sub

    Public Function ToStringFormat() As String
        ' Str uses a period decimal and adds a leading space for non-negative numbers; Val reads
        ' both back when parsing.
        Return CStr(Layer) & ";" & CStr(ProgLayer) & ";" & Str(Revil) & ";" & CStr(CInt(CutType)) & ";" & ToolCode & ";" & CStr(ModeGlobalBounds)
    End Function

End Class
End Namespace
