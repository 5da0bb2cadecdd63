' Checks that a service started without a given configuration answers QueryHardware3 with one that
' includes an Advantech DAQNavi device.
Imports GaldeLio.HardwareServiceCore5
Imports Xunit

Public Class ConnectionTests
    <Fact>
    Public Sub QueryHardwareListsTheDefaultConfiguration()
        Using service As New TestService()
            Dim client As Connection = service.Connect()
            Dim config As HardwareConfiguration = client.QueryHardware3()
            Assert.NotNull(config)
            Assert.Contains(config.Devices, Function(d) d.Type = HardwareDeviceTypeEnum.AdvantechDAQNavi)
        End Using
    End Sub
End Class
