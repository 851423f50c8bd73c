Imports VStudioClass

''' <summary>
''' The cut-type names of the board's lists (cboL1) are read back as codes when a tool is chosen
''' (MainWindow.8 cmdL1 -> SceltaTool filters by GeEnumtCode(TipoDiTaglio)) and when pen colours are saved (Colori).
''' </summary>
Public Class CutTypeNameTests
    <Fact>
    Public Sub EveryCutTypeNameReadsBackAsItsCode()
        For code As Integer = 0 To 13
            Dim name As String = ImageCut.FunzioniGeneriche.GetCutTypeName(CType(code, EnumClass.TypeOfCut))
            Assert.False(String.IsNullOrEmpty(name), "no name for code " & code)
            Assert.Equal(code, ImageCut.FunzioniGeneriche.GeEnumtCode(name))
        Next
        Assert.Equal(-1, ImageCut.FunzioniGeneriche.GeEnumtCode("Laser"))
    End Sub
End Class
