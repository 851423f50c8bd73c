Imports System.Runtime.Serialization
Imports SmartCut

' Only what loads without PresentationCore/PresentationFramework runs under Mono: every window of SmartCut and
' 023's LavorazioneShared (CNC, settings, tools) are WPF, so the licence checks are what can be tested here.
Public Class LicenceTests

    ' The start-cut gate (frmCutting3.cmdStartCut) refuses to cut when a rent licence's last start, stored on the
    ' dongle, lies after the present time: the clock was moved back. The dongle is read by Vkey's constructor
    ' (SDX.dll, not here), so the key is made without it and given the values the dongle would hold.
    <Fact>
    Sub RentLicenceRefusesAClockMovedBackAndOtherLicencesPass()
        Dim key As Vkey = CType(FormatterServices.GetUninitializedObject(GetType(Vkey)), Vkey)
        key.Rent = True
        key.DataUltimoAvvio = Date.Today.AddDays(2)
        key.HHMMUltimoAvvio = "09:30"
        Sicurezza.Dongle = key
        Assert.False(Sicurezza.ControlloRimessaOrologio())

        key.Rent = False
        Assert.True(Sicurezza.ControlloRimessaOrologio())
    End Sub

End Class
