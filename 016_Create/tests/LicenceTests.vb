Imports Create

''' <summary>
''' Saving a design (Save, Save As, New and closing with save) asks Vkey for the dongle first and
''' refuses with "DEMO LICENSE CAN'T SAVE" when it reports no key. With no key attached - here not
''' even the key's driver - the check must report no key rather than fail.
''' </summary>
Public Class LicenceTests
    <Fact>
    Public Sub NoDongleReportsNoKey()
        Dim key As New Vkey()
        Assert.True(key.NoKeyFound)
        Assert.True(String.IsNullOrEmpty(key.Matricola))
    End Sub
End Class
