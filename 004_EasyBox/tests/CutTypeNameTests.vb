Imports VStudioClass

''' <summary>
''' The cut-type names shown in the board's cut-type lists are read back as codes when a tool is chosen
''' (MainWindow.7 cmdL1 -> GeEnumtCode(SceltaTool.TipoDiTaglio)) and when pen colours are saved (Colori).
''' </summary>
Public Class CutTypeNameTests
    <Fact>
    Public Sub EveryCutTypeNameReadsBackAsItsCode()
        For code As Integer = 0 To 13
            Dim name As String = EasyBox.FunzioniGeneriche.GetCutTypeName(CType(code, EnumClass.TypeOfCut))
            Assert.False(String.IsNullOrEmpty(name), "no name for code " & code)
            Assert.Equal(code, EasyBox.FunzioniGeneriche.GeEnumtCode(name))
        Next
    End Sub

    <Fact>
    Public Sub IdentifierSpellingOfNormalCutGivesItsCode()
        Assert.Equal(CInt(EnumClass.TypeOfCut.NormalCut), EasyBox.FunzioniGeneriche.GeEnumtCode("NormalCut"))
    End Sub

    <Fact>
    Public Sub UnknownNameGivesNoCode()
        Assert.Equal(-1, EasyBox.FunzioniGeneriche.GeEnumtCode("Laser"))
    End Sub
End Class
