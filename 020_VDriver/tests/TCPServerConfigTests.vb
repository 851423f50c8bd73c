''' <summary>
''' Start-up job: MainWindow loads Settings\TCPServerConfig.xml through TCPServerConfig before it starts the three servers.
''' </summary>
Public Class TCPServerConfigTests

    <Fact>
    Public Sub ShippedConfigPointsEveryChannelAtThisMachine()
        Dim conf As New VDriver.TCPServerConfig(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings", "TCPServerConfig.xml"))

        Assert.Equal("127.0.0.1", conf.IP_HPGL)
        Assert.Equal("127.0.0.1", conf.IP_Control)
        Assert.Equal("127.0.0.1", conf.IP_Monitor)
        Assert.Equal(3, New Integer() {conf.Port_HPGL, conf.Port_Control, conf.Port_Monitor}.Where(Function(p) p > 0).Distinct.Count)
        Assert.False(conf.Debug_Mode)
    End Sub

End Class
