Imports VStudioClass

Public Class CutTypeNameTests
    ' Colori.ReadFromFile names each pen file's cut type with GetCutTypeName(n) and WriteToFile picks
    ' the file back from GeEnumtCode(name): every code 0..13 must come back unchanged, or a saved
    ' colour moves to another cut type.
    <Fact>
    Public Sub EveryCutTypeNameMapsBackToItsCode()
        For code As Integer = 0 To 13
            Dim name As String = WelraDor.Utility.GetCutTypeName(CType(code, EnumClass.TypeOfCut))
            Assert.Equal(code, WelraDor.Utility.GeEnumtCode(name))
        Next
        Assert.Equal(-1, WelraDor.Utility.GeEnumtCode("no such cut"))
    End Sub
End Class
