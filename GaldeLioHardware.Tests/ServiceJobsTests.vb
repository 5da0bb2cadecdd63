Imports GaldeLio.HardwareServiceCore5
Imports Xunit

''' <summary>
''' Each job a WCF client asks of the running service, through the client class Connection.
''' </summary>
Public Class ServiceJobsTests

    Private Shared Function StandardConfiguration() As XElement
        Return Devices(NetworkDevice(), DaqDevice(),
                       Device(HardwareDeviceTypeEnum.AeqSendGpi, 800, parameters:=<additionalParameters><aeqIpAddress>127.0.0.1</aeqIpAddress></additionalParameters>),
                       Device(HardwareDeviceTypeEnum.XKeys, 1000, 1351, Nothing, 4, 12))
    End Function

    <Fact>
    Public Sub RegisteringGivesFreeHandlesAndTheSameReferenceReplacesItsRegistration()
        Using service As New TestService(StandardConfiguration())
            Dim first As Connection = service.Connect("first")
            service.Connect("second")
            ' Queries the admin state again on each call, so each assertion sees the current
            ' clients.
            Dim clients = Function() first.AdminQueryStateObject(TestService.AdminPassword).Clients
            ' Two registrations on a fresh service receive handles 1 and 2.
            Assert.Equal({1UI, 2UI}, clients().Select(Function(c) c.ClientHandle).OrderBy(Function(h) h))

            ' Registering the reference "first" again replaces its entry, which leaves two clients
            ' with each reference listed once.
            service.Connect("first")
            Assert.Equal(2, clients().Count)
            Assert.Equal({"first", "second"}, clients().Select(Function(c) c.TheirConnectionReference).OrderBy(Function(r) r))

            Dim handle As UInteger
            ' A wrong key is refused through the raw channel; the handle is not examined.
            Assert.Equal(HardwareReturnCodeEnum.InvalidRegistrationKey, service.OpenChannel().Register("wrong", "fourth", handle, ""))

            Dim third As Connection = service.Connect("third")
            ' Disconnect removes the registration from the admin view.
            Assert.Equal(HardwareReturnCodeEnum.OK, third.Disconnect())
            Assert.DoesNotContain(clients(), Function(c) c.TheirConnectionReference = "third")
        End Using
    End Sub

    <Fact>
    Public Sub EachQueryReturnsItsOwnSelectionOfDevices()
        Dim config As XElement = StandardConfiguration()
        config.Add(Device(HardwareDeviceTypeEnum.VirtualNetwork, 301))
        ' The last element is the device just added, so only device 301 is disabled.
        config.Elements.Last.Element("availability").Value = CStr(CInt(AvailabilityEnum.Disabled))
        Using service As New TestService(config)
            Dim client As Connection = service.Connect()
            Dim references = Function(c As HardwareConfiguration) c.Devices.Select(Function(d) d.DeviceReference).OrderBy(Function(r) r).ToArray

            ' Each query returns its own set: QueryHardware gives 0, 300, 301 and 600, the
            ' disabled 301 included; QueryHardware2 adds 800; QueryHardware3 adds 1000 as well.
            Assert.Equal({0, 300, 301, 600}, references(client.QueryHardware()))
            Assert.Equal({0, 300, 301, 600, 800}, references(client.QueryHardware2()))
            Assert.Equal({0, 300, 301, 600, 800, 1000}, references(client.QueryHardware3()))
            ' The available list and the slim query leave out 301 and 600 but keep 800 and 1000.
            Assert.Equal({0, 300, 800, 1000}, references(client.GetAvailableHardware()))
            Dim slim = client.QueryHardwareSlim()
            Assert.Equal({0, 300, 800, 1000}, slim.Select(Function(d) d.Reference).OrderBy(Function(r) r))
            ' The slim entry for device 300 still lists all 24 of its lines.
            Assert.Equal(24, slim.First(Function(d) d.Reference = 300).Lines.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ASubscribedClientReceivesTheEventsOfItsLinesOnly()
        Using service As New TestService(StandardConfiguration())
            Dim client As Connection = service.Connect()
            Dim log As New EventLog(client)
            ' Starts True, so the assertion proves that the call wrote False back through the
            ' ByRef argument.
            Dim isOn As Boolean = True
            Assert.Equal(HardwareReturnCodeEnum.OK, client.SubscribeWithStateReturn(300, 1, isOn))
            Assert.False(isOn)
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Subscribe(300, 2))
            ' Subscribing to the same line twice returns AlreadySubscribed instead of OK.
            Assert.Equal(HardwareReturnCodeEnum.AlreadySubscribed, client.Subscribe(300, 2))

            SendTcp(VndTcpPort, "LINE 1 ON" & vbCr & "LINE 3 ON" & vbCr)
            Assert.True(TestService.WaitFor(Function() log.Has(300, 1, True)))
            Threading.Thread.Sleep(300)
            Assert.False(log.Has(300, 3, True))

            Assert.Equal(HardwareReturnCodeEnum.OK, client.Unsubscribe(300, 1))
            Assert.Equal(HardwareReturnCodeEnum.NotSubscribed, client.Unsubscribe(300, 1))
            SendTcp(VndTcpPort, "LINE 1 OFF" & vbCr & "LINE 2 ON" & vbCr)
            Assert.True(TestService.WaitFor(Function() log.Has(300, 2, True)))
            Assert.False(log.Has(300, 1, False))
        End Using
    End Sub

    <Fact>
    Public Sub AMonitoringClientReceivesEveryEventUntilItUnsubscribes()
        Using service As New TestService(StandardConfiguration())
            Dim monitor As Connection = service.Connect("monitor")
            Dim log As New EventLog(monitor)
            ' Monitoring needs no per-line subscription: events from device 300 and device 0 both
            ' arrive, including a change this client made itself.
            Assert.Equal(HardwareReturnCodeEnum.OK, monitor.SubscribeToMonitoring())
            SendTcp(VndTcpPort, "LINE 5 ON" & vbCr)
            Assert.True(TestService.WaitFor(Function() log.Has(300, 5, True)))
            Assert.Equal(HardwareReturnCodeEnum.OK, monitor.SetHardwareLine(0, 9, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Assert.True(TestService.WaitFor(Function() log.Has(0, 9, True)))

            Assert.Equal(HardwareReturnCodeEnum.OK, monitor.UnsubscribeFromMonitoring())
            SendTcp(VndTcpPort, "LINE 6 ON" & vbCr)
            Threading.Thread.Sleep(500)
            Assert.False(log.Has(300, 6, True))

            ' A caller that appears on loopback registers through the raw interface and passes its
            ' handle to subscribe to monitoring and to unsubscribe from it.
            Using relay As New LoopbackRelay
                Dim onLoopback As IHardwareServer = service.OpenChannel(relay.ServiceUri)
                Dim handle As UInteger
                Assert.Equal(HardwareReturnCodeEnum.OK, onLoopback.Register(TestService.RegistrationKey, "loopback monitor", handle, ""))
                Assert.Equal(HardwareReturnCodeEnum.OK, onLoopback.SubscribeToMonitoring(handle))
                Assert.Equal(HardwareReturnCodeEnum.OK, onLoopback.UnsubscribeFromMonitoring(handle))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SetHardwareLineSetsClearsAndPulsesAnOutputLine()
        Using service As New TestService(StandardConfiguration())
            Dim client As Connection = service.Connect()
            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetHardwareLine(300, 17, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Assert.Equal(HardwareLineStateEnum.Set, client.GetLineState(300, 17))
            ' GetLineState returns the commanded state, and GetLineIsOn returns whether the line
            ' is on.
            Assert.True(client.GetLineIsOn(300, 17))

            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetHardwareLine(300, 17, HardwareLineStateEnum.Clear, TimeSpan.Zero))
            Assert.False(client.GetLineIsOn(300, 17))

            ' A 600 ms pulse reads as Pulse and on at once, then drops to Clear and off once its
            ' time has passed.
            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetHardwareLine(300, 18, HardwareLineStateEnum.Pulse, TimeSpan.FromMilliseconds(600)))
            Assert.Equal(HardwareLineStateEnum.Pulse, client.GetLineState(300, 18))
            Assert.True(client.GetLineIsOn(300, 18))
            Assert.True(TestService.WaitFor(Function() client.GetLineState(300, 18) = HardwareLineStateEnum.Clear))
            Assert.False(client.GetLineIsOn(300, 18))

            ' An unknown device and an out-of-range line are each refused with their own code.
            Assert.Equal(HardwareReturnCodeEnum.DeviceNotAvailable, client.SetHardwareLine(999, 1, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Assert.Equal(HardwareReturnCodeEnum.LineNotAvailable, client.SetHardwareLine(300, 99, HardwareLineStateEnum.Set, TimeSpan.Zero))
        End Using
    End Sub

    <Fact>
    Public Sub GetAllLineStatesReportsTheLinesOfEnabledDevices()
        Using service As New TestService(StandardConfiguration())
            Dim client As Connection = service.Connect()
            client.SetHardwareLine(0, 10, HardwareLineStateEnum.Set, TimeSpan.Zero)
            Dim states As List(Of CurrentLineState) = client.GetAllLineStates(TestService.AdminPassword)
            ' Expects 24 + 16 + 255 + 16 = 311 entries, one per line; the 24 are device 300's
            ' lines.
            Assert.Equal(24 + 16 + 255 + 16, states.Count)
            Assert.Contains(states, Function(s) s.LineIndex = 10 AndAlso s.State = HardwareLineStateEnum.Set AndAlso s.IsOn)
            ' A wrong password yields an empty list, not an exception.
            Assert.Empty(client.GetAllLineStates("wrong"))
        End Using
    End Sub

    <Fact>
    Public Sub AHeartbeatLineFlashesWhileRegistered()
        Using service As New TestService(StandardConfiguration())
            Dim client As Connection = service.Connect()
            Assert.Equal(HardwareReturnCodeEnum.NotAnOutputLine, client.RegisterHeartbeatLine(300, 1))
            Assert.Equal(HardwareReturnCodeEnum.OK, client.RegisterHeartbeatLine(300, 20))
            ' A registered heartbeat line reads as Flash and is seen both on and off while it
            ' flashes.
            Assert.Equal(HardwareLineStateEnum.Flash, client.GetLineState(300, 20))
            Assert.True(TestService.WaitFor(Function() client.GetLineIsOn(300, 20)))
            Assert.True(TestService.WaitFor(Function() Not client.GetLineIsOn(300, 20)))

            Assert.Equal(HardwareReturnCodeEnum.HeartbeatLineNotRegistered, client.UnregisterHeartbeatLine(300, 21))
            Assert.Equal(HardwareReturnCodeEnum.OK, client.UnregisterHeartbeatLine(300, 20))
            Assert.Equal(HardwareLineStateEnum.Clear, client.GetLineState(300, 20))
        End Using
    End Sub

    <Fact>
    Public Sub SetHardwareConfigSavesTheConfigurationAndRunsIt()
        Using service As New TestService(StandardConfiguration())
            Dim client As Connection = service.Connect()
            Dim config As HardwareConfiguration = client.QueryHardware3()
            Dim vnd As VirtualNetworkDevice = config.Devices.OfType(Of VirtualNetworkDevice).Single
            vnd.Description = "Renamed"
            vnd.OnExpression = "GO {0}"
            ' A Nothing device is appended; both saves must still return OK, and the later lookup
            ' skips Nothing entries.
            config.Devices.Add(Nothing)
            ' Saved once from a caller that appears on loopback through the relay, then again over
            ' a direct channel; each save returns OK.
            Using relay As New LoopbackRelay
                Dim onLoopback As IHardwareServer = service.OpenChannel(relay.ServiceUri)
                Assert.Equal(HardwareReturnCodeEnum.OK, onLoopback.SetHardwareConfig(config))
            End Using
            Assert.Equal(HardwareReturnCodeEnum.OK, service.OpenChannel().SetHardwareConfig(config))

            ' The new description reaches both the configuration file and the running service.
            Assert.Contains("Renamed", IO.File.ReadAllText(service.ConfigFile))
            Assert.Equal("Renamed", client.QueryHardware3().Devices.Single(Function(d) d IsNot Nothing AndAlso d.DeviceReference = 300).Description)
            client.SubscribeToMonitoring()
            ' The log is created after subscribing but before the text is sent, so the resulting
            ' event is recorded.
            Dim log As New EventLog(client)
            SendTcp(VndTcpPort, "GO 4" & vbCr)
            Assert.True(TestService.WaitFor(Function() log.Has(300, 4, True)))
        End Using
    End Sub

    <Fact>
    Public Sub ThePatchBayIsSavedWithTheConfiguration()
        Using service As New TestService(StandardConfiguration())
            Dim client As IHardwareServer = service.OpenChannel()
            Dim bay As New PatchBay
            bay.Links.Add(New PatchBayLink With {.Device1Reference = 300, .Line1Reference = 1, .Device2Reference = 0, .Line2Reference = 9})
            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetPatchBayConfiguration(bay))

            Dim read As PatchBay = Nothing
            Assert.Equal(HardwareReturnCodeEnum.OK, client.GetPatchBayConfiguration(read))
            Dim link As PatchBayLink = read.Links.Single
            Assert.Equal({300, 1, 0, 9}, {link.Device1Reference, link.Line1Reference, link.Device2Reference, link.Line2Reference})
            ' The file holds the second device reference as an element with value 0, so a zero
            ' reference is written rather than left out.
            Assert.Contains("<device2>0</device2>", IO.File.ReadAllText(service.ConfigFile))
        End Using
    End Sub

    <Fact>
    Public Sub AdministratorsSeeTheServiceAndItsClients()
        Using service As New TestService(StandardConfiguration())
            Dim client As Connection = service.Connect("Admin - Service Monitor")
            client.Subscribe(300, 1)
            Dim state As HardwareServerState = client.AdminQueryStateObject(TestService.AdminPassword)
            ' The admin state reports the service assembly's version, server events that mention
            ' registration, and the subscription in this client's own log; Single holds because
            ' this is the only registered client.
            Assert.Equal(GetType(HardwareServer).Assembly.GetName.Version, state.ServerVersion)
            Assert.Contains(state.ServerEvents, Function(e) e.EventText.Contains("Registered"))
            Assert.Contains(state.Clients.Single.LogEvents, Function(e) e.EventText.StartsWith("Subscribed to Line"))
            Assert.Contains("Admin - Service Monitor", client.AdminQueryState(TestService.AdminPassword))
            Assert.Equal(GetType(HardwareServer).Assembly.GetName.Version, client.GetVersion())

            ' A wrong password gives an object with no clients and an empty text rather than an
            ' exception.
            Assert.Empty(client.AdminQueryStateObject("wrong").Clients)
            Assert.Equal("", client.AdminQueryState("wrong"))
        End Using
    End Sub

    <Fact>
    Public Sub StoppingTheServiceTellsItsClients()
        ' Declared outside the Using so that the handler's closure and the final assertion share
        ' it.
        Dim terminated As Boolean
        Using service As New TestService(StandardConfiguration())
            Dim client As Connection = service.Connect()
            AddHandler client.OnServiceTerminating, Sub() terminated = True
            ' Stopping the server raises OnServiceTerminating on the connected client.
            service.Server.StopServer()
            Assert.True(TestService.WaitFor(Function() terminated))
        End Using
    End Sub
End Class
