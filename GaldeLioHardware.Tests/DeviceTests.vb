' Starts a TestService with one device built by ConfigXml for each scenario and drives that
' device, either from outside through TCP, UDP or its driver, or through the client's
' SetHardwareLine. Each test then polls with TestService.WaitFor until the effect shows up in an
' EventLog, in a peer's received data or in the client's line state. In a Using with several
' resources, the peers listed before the service are created first, so they are listening when the
' device starts sending, and they are disposed after it.
Imports GaldeLio.HardwareServiceCore5
Imports Xunit

''' <summary>
''' Each device type doing its work in the running service.
''' </summary>
Public Class DeviceTests

    <Fact>
    Public Sub NetworkTextSwitchesInputLinesByTcpAndUdp()
        Using service As New TestService(Devices(NetworkDevice()))
            Dim client As Connection = service.Connect()
            Dim log As New EventLog(client)
            client.Subscribe(300, 2)
            client.Subscribe(300, 7)
            SendTcp(VndTcpPort, "line 2 on" & vbCr & "LINE 2")
            Assert.True(TestService.WaitFor(Function() log.Has(300, 2, True)))
            SendTcp(VndTcpPort, "LINE 2 OFF" & vbCr)
            Assert.True(TestService.WaitFor(Function() log.Has(300, 2, False)))
            ' A UDP datagram is sent without a terminator.
            SendUdp(VndUdpPort, "LINE 7 ON")
            Assert.True(TestService.WaitFor(Function() log.Has(300, 7, True)))
            Assert.True(client.GetLineIsOn(300, 7))
            Assert.False(client.GetLineIsOn(300, 2))
        End Using
    End Sub

    <Fact>
    Public Sub ACommandSplitAcrossTcpWritesWaitsForItsTwoCharacterTerminator()
        ' The terminator setting configures CR LF, the two characters that end the second piece.
        Using service As New TestService(Devices(NetworkDevice(settings:=<s><terminator>%0D%0A</terminator></s>))),
              sender As New Net.Sockets.TcpClient("127.0.0.1", VndTcpPort)
            Dim client As Connection = service.Connect()
            Dim log As New EventLog(client)
            client.Subscribe(300, 1)
            For Each piece In {"LINE 1 ", "ON" & vbCrLf}
                Dim data As Byte() = Text.Encoding.UTF8.GetBytes(piece)
                sender.GetStream.Write(data, 0, data.Length)
                Threading.Thread.Sleep(500)
            Next
            Assert.True(TestService.WaitFor(Function() log.Has(300, 1, True)))
        End Using
    End Sub

    <Fact>
    Public Sub AChangedNetworkOutputSendsItsTextByUdpAndTcp()
        Using udp As New UdpPeer(VndUdpSendPort), tcp As New TcpPeer(VndTcpConnectPort),
              service As New TestService(Devices(NetworkDevice(settings:=<s><terminator>%0D%0A</terminator></s>)))
            Dim client As Connection = service.Connect()
            client.SetHardwareLine(300, 17, HardwareLineStateEnum.Set, TimeSpan.Zero)
            Assert.True(TestService.WaitFor(Function() udp.Received.Contains("LINE 17 ON" & vbCrLf)))
            Assert.True(TestService.WaitFor(Function() tcp.Text = "LINE 17 ON" & vbCrLf))
            client.SetHardwareLine(300, 17, HardwareLineStateEnum.Clear, TimeSpan.Zero)
            Assert.True(TestService.WaitFor(Function() udp.Received.Contains("LINE 17 OFF" & vbCrLf)))
            ' Exactly two datagrams, one per change, show the device sends nothing else in the
            ' meantime.
            Assert.Equal(2, udp.Received.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AdvancedMatchingUsesEachLinesOwnTextWithinItsTimes()
        Dim settings As XElement = <s>
                                       <stringMatchMode>Advanced</stringMatchMode>
                                       <sendCommandOnConnect>true</sendCommandOnConnect>
                                       <onConnectCommand>HELLO</onConnectCommand>
                                       <lineCommands>
                                           <lineCommand><lineNumber>3</lineNumber><onCommand>MIC\d+ LIVE</onCommand><offCommand>MIC DEAD</offCommand><timeType>1</timeType></lineCommand>
                                           <lineCommand><lineNumber>4</lineNumber><onCommand>FOUR</onCommand><offCommand>NOT FOUR</offCommand><timeType>0</timeType></lineCommand>
                                           <lineCommand><lineNumber>18</lineNumber><onCommand>LAMP%20ON</onCommand><offCommand>LAMP OFF</offCommand><timeType>1</timeType></lineCommand>
                                           <lineCommand><lineNumber>19</lineNumber><onCommand>NEVER</onCommand><offCommand>NEVER</offCommand><timeType>2</timeType>
                                               <times><time><dayOfWeek><%= CInt(Now.AddDays(1).DayOfWeek) %></dayOfWeek><startTime>00:00:00</startTime><endTime>23:59:59</endTime></time></times>
                                           </lineCommand>
                                       </lineCommands>
                                   </s>
        Using tcp As New TcpPeer(VndTcpConnectPort), service As New TestService(Devices(NetworkDevice(settings:=settings)))
            Dim client As Connection = service.Connect()
            client.SubscribeToMonitoring()
            Dim log As New EventLog(client)
            SendTcp(VndTcpPort, "MIC12 LIVE" & vbCr & "FOUR" & vbCr)
            Assert.True(TestService.WaitFor(Function() log.Has(300, 3, True)))
            Assert.False(client.GetLineIsOn(300, 4))

            client.SetHardwareLine(300, 19, HardwareLineStateEnum.Set, TimeSpan.Zero)
            client.SetHardwareLine(300, 18, HardwareLineStateEnum.Set, TimeSpan.Zero)
            Assert.True(TestService.WaitFor(Function() tcp.Text.Contains("LAMP ON" & vbCr)))
            ' HELLO is sent as soon as the device connects, so it comes before any line text.
            Assert.StartsWith("HELLO" & vbCr, tcp.Text)
            Assert.DoesNotContain("NEVER", tcp.Text)
        End Using
    End Sub

    ''' <summary>
    ''' On one Linux host a datagram from the sender's port 2001 to port 2001 comes back to the
    ''' sender's own socket, so each side is tested against a peer here: the receiver gets AEQ_RUN
    ''' packets from a peer, and the sender, finding port 2001 held, sends from another port.
    ''' </summary>
    <Fact>
    Public Sub AeqDevicesReceiveAndSendRunPackets()
        ' A run packet is "AEQ_RUN:" followed by two raw bytes, the line and the state; run(12, 1)
        ' gives those eight characters plus the bytes 12 and 1.
        Dim run = Function(line As Byte, state As Byte) Text.Encoding.ASCII.GetString(Text.Encoding.ASCII.GetBytes("AEQ_RUN:").Concat({line, state}).ToArray)
        Using service As New TestService(Devices(Device(HardwareDeviceTypeEnum.AeqReceiveGpo, 900)))
            Dim client As Connection = service.Connect()
            Dim log As New EventLog(client)
            client.Subscribe(900, 12)
            SendUdp(Hardware.DefaultAeqPort, run(12, 1))
            Assert.True(TestService.WaitFor(Function() log.Events.Any(Function(e) e.DeviceLineIndex = 12 AndAlso (e.IsOn OrElse e.PreviousState = HardwareLineStateEnum.Pulse))))
        End Using
        ' The peer holds the AEQ port before the sender starts.
        Using peer As New UdpPeer(Hardware.DefaultAeqPort),
              service As New TestService(Devices(Device(HardwareDeviceTypeEnum.AeqSendGpi, 800, parameters:=<additionalParameters><aeqIpAddress>127.0.0.1</aeqIpAddress></additionalParameters>)))
            Dim client As Connection = service.Connect()
            client.SetHardwareLine(800, 7, HardwareLineStateEnum.Set, TimeSpan.Zero)
            Assert.True(TestService.WaitFor(Function() peer.Received.Contains(run(7, 1))))
        End Using
    End Sub

    <Fact>
    Public Sub DaqOutputsAreWrittenToTheBoardAndReadBackOnItsInputs()
        Using service As New TestService(Devices(DaqDevice()))
            Dim client As Connection = service.Connect()
            client.SetHardwareLine(0, 11, HardwareLineStateEnum.Set, TimeSpan.Zero)
            Assert.True(TestService.WaitFor(Function() client.GetLineIsOn(0, 3)))
            client.SetHardwareLine(0, 11, HardwareLineStateEnum.Clear, TimeSpan.Zero)
            Assert.True(TestService.WaitFor(Function() Not client.GetLineIsOn(0, 3)))
            Assert.Contains("Board Id: 0", DaqNaviDevices.GetDeviceInfo(client.QueryHardware3().Devices.OfType(Of DAQNaviDevice).Single))
        End Using
    End Sub

    <Fact>
    Public Sub UsbPioOutputsReachTheBoardAndAreReadBackWhenReopened()
        Dim pio As XElement = Device(HardwareDeviceTypeEnum.BmcmUsbPio, 600, parameters:=<additionalParameters><deviceIdOrSerial>0</deviceIdOrSerial></additionalParameters>)
        pio.Element("hardwareLines").Remove()
        Using service As New TestService(Devices(pio))
            Dim client As Connection = service.Connect()
            client.SetHardwareLine(600, 19, HardwareLineStateEnum.Set, TimeSpan.Zero)
            Dim port3 As UInteger
            Assert.True(TestService.WaitFor(Function()
                                                ' The board is read directly through the LIBAD
                                                ' driver until the port value equals 4.
                                                LIBAD4.LIBAD.ad_discrete_in(1, &H3000003, 0, port3)
                                                Return port3 = 4UI
                                            End Function))
            Dim config As HardwareConfiguration = client.QueryHardware3()
            config.Devices.Single(Function(d) d.DeviceReference = 600).Lines.Single(Function(l) l.LineIndex = 19).State = HardwareLineStateEnum.Clear
            config.Devices.Single(Function(d) d.DeviceReference = 600).Lines.Single(Function(l) l.LineIndex = 19).IsOn = False
            service.OpenChannel().SetHardwareConfig(config)
            Assert.True(client.GetLineIsOn(600, 19))
        End Using
    End Sub

    <Fact>
    Public Sub XKeysUnitsAreFoundOpenedAndDriven()
        Using service As New TestService(Devices(Device(HardwareDeviceTypeEnum.XKeys, 1000, 1351, Nothing, 4, 12)))
            Dim client As Connection = service.Connect()
            ' Opening is checked through the server events in the admin state, which needs the
            ' admin password.
            Assert.Contains(client.AdminQueryStateObject(TestService.AdminPassword).ServerEvents, Function(e) e.EventText = "XKeys 1000: Device opened")
            client.SetHardwareLine(1000, 15, HardwareLineStateEnum.Set, TimeSpan.Zero)
            Assert.True(client.GetLineIsOn(1000, 15))
            Assert.Equal(HardwareLineStateEnum.Clear, client.GetLineState(1000, 1))
        End Using
    End Sub

    <Fact>
    Public Sub AKMTronicLanBoardReportsAndSetsItsRelays()
        Dim board As XElement = KMTronicLanBoard()
        Using peer As New UdpPeer(KMTronicPeerPort, Function(command) If(command = "FF0000", "01000000", Nothing)),
              service As New TestService(Devices(board))
            Dim client As Connection = service.Connect()
            Assert.True(TestService.WaitFor(Function() client.GetLineIsOn(500, 2)))
            client.SetHardwareLine(500, 3, HardwareLineStateEnum.Set, TimeSpan.Zero)
            Assert.True(TestService.WaitFor(Function() peer.Received.Contains("FFE006")))
            ' The older QueryHardware also reports the board's type.
            Assert.Equal(HardwareDeviceTypeEnum.KMTronic, client.QueryHardware().Devices.Single(Function(d) d.DeviceReference = 500).Type)
        End Using
    End Sub
End Class
