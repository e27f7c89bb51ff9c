Imports AutoGasLib
Imports Xunit

''' <summary>
''' The device's own WiFi and TCP/IP settings as the options page reads, saves, resets and restarts
''' them through CGasMeter, answered by the simulated analyser.
''' </summary>
Public Class DeviceWiFiTests

    <Fact>
    Public Sub SavedSettingsReadBackAndResetGivesTheDirectModeDefaults()
        Dim comm As CComStream = Nothing
        Dim meter As CGasMeter = GasMeterTests.Connect(comm)
        Try
            Dim wifi As New WiFiConfig With {.mode = WiFiModes.ViaAP, .auth = AuthTypes.AuthWPA2PSK, .ssid = "Workshop", .wifipassword = "secret12", .wifichannel = 6}
            Dim tcp As New TCPIPConfig With {.ip = "10.1.2.3", .ipmask = "255.255.0.0", .gw = "10.1.0.1", .port = "3017"}
            ' The new-MAC flag travels in the mode byte beside the mode.
            meter.AssignNewMAC = True
            Assert.Equal(GasCode.Success, meter.ReqGAWiFiSettings(wifi, True, True))
            Assert.Equal(GasCode.Success, meter.ReqGATCPIPSettings(tcp, True, True))
            Assert.Equal(GasCode.Success, meter.ReqRestartGAWiFiModule(True))

            meter.AssignNewMAC = False
            Dim readWifi As New WiFiConfig()
            Dim readTcp As New TCPIPConfig()
            Assert.Equal(GasCode.Success, meter.ReqGAWiFiSettings(readWifi, True))
            Assert.Equal(GasCode.Success, meter.ReqGATCPIPSettings(readTcp, True))
            Assert.Equal(WiFiModes.ViaAP, readWifi.mode)
            Assert.True(meter.AssignNewMAC)
            Assert.Equal(AuthTypes.AuthWPA2PSK, readWifi.auth)
            Assert.Equal("Workshop", readWifi.ssid)
            Assert.Equal("secret12", readWifi.wifipassword)
            Assert.Equal(6, readWifi.wifichannel)
            Assert.Equal("10.1.2.3", readTcp.ip)
            Assert.Equal("255.255.0.0", readTcp.ipmask)
            Assert.Equal("10.1.0.1", readTcp.gw)
            Assert.Equal("3017", readTcp.port)

            ' An address with a part missing is refused, and the device keeps the one it has.
            tcp.ip = "10.1.2"
            Assert.Equal(GasCode.Failure, meter.ReqGATCPIPSettings(tcp, True, True))
            Assert.Equal(GasCode.Success, meter.ReqGATCPIPSettings(readTcp, True))
            Assert.Equal("10.1.2.3", readTcp.ip)

            Assert.Equal(GasCode.Success, meter.ReqResetWiFiSettings(True))
            Assert.Equal(GasCode.Success, meter.ReqGAWiFiSettings(readWifi, True))
            Assert.Equal(GasCode.Success, meter.ReqGATCPIPSettings(readTcp, True))
            Assert.Equal(WiFiModes.AP, readWifi.mode)
            Assert.False(meter.AssignNewMAC)
            Assert.Equal("10.10.10.10", readTcp.ip)
            Assert.Equal("255.255.255.0", readTcp.ipmask)
        Finally
            GasMeterTests.Disconnect(meter, comm)
        End Try
    End Sub

End Class
