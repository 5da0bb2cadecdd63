Imports GaldeLio.HardwareServiceCore5
Imports Xunit

''' <summary>
''' The patch bay's link rules, and the configuration file as the service writes and reads it.
''' </summary>
Public Class PatchBayAndConfigurationTests

    <Fact>
    Public Sub EachKindOfLinkDrivesItsPatchedLine()
        Dim bay As XElement = PatchBay(Link(300, 1, 0, 9, PatchBayLink.DirectionEnum.OneWay),
                                       Link(300, 17, 300, 18, PatchBayLink.DirectionEnum.TwoWay),
                                       Link(300, 2, 300, 19, PatchBayLink.DirectionEnum.OneWayPulse),
                                       Link(300, 3, 300, 20, PatchBayLink.DirectionEnum.OneWayToggle),
                                       Link(300, 4, 300, 21, PatchBayLink.DirectionEnum.OneWay, 300, 5))
        Using service As New TestService(Devices(NetworkDevice(), DaqDevice()), bay)
            Dim client As Connection = service.Connect()
            ' Reads the line afresh through WCF on each call, so WaitFor can poll it.
            Dim isOn = Function(device As Integer, line As Integer) client.GetLineIsOn(device, line)

            SendTcp(VndTcpPort, "LINE 1 ON" & vbCr)
            ' A one-way link follows its source both on and off.
            Assert.True(TestService.WaitFor(Function() isOn(0, 9)))
            SendTcp(VndTcpPort, "LINE 1 OFF" & vbCr)
            Assert.True(TestService.WaitFor(Function() Not isOn(0, 9)))

            client.SetHardwareLine(300, 18, HardwareLineStateEnum.Set, TimeSpan.Zero)
            Assert.True(TestService.WaitFor(Function() isOn(300, 17)))
            client.SetHardwareLine(300, 17, HardwareLineStateEnum.Clear, TimeSpan.Zero)
            Assert.True(TestService.WaitFor(Function() Not isOn(300, 18)))

            SendTcp(VndTcpPort, "LINE 2 ON" & vbCr)
            Assert.True(TestService.WaitFor(Function() client.GetLineState(300, 19) = HardwareLineStateEnum.Pulse))
            Assert.True(TestService.WaitFor(Function() client.GetLineState(300, 19) = HardwareLineStateEnum.Clear, 3))
            Assert.True(isOn(300, 2))

            SendTcp(VndTcpPort, "LINE 3 ON" & vbCr)
            Assert.True(TestService.WaitFor(Function() isOn(300, 20)))
            SendTcp(VndTcpPort, "LINE 3 OFF" & vbCr)
            Threading.Thread.Sleep(300)
            Assert.True(isOn(300, 20))
            SendTcp(VndTcpPort, "LINE 3 ON" & vbCr)
            Assert.True(TestService.WaitFor(Function() Not isOn(300, 20)))

            SendTcp(VndTcpPort, "LINE 4 ON" & vbCr)
            Threading.Thread.Sleep(500)
            Assert.False(isOn(300, 21))
            SendTcp(VndTcpPort, "LINE 4 OFF" & vbCr & "LINE 5 ON" & vbCr)
            Threading.Thread.Sleep(300)
            SendTcp(VndTcpPort, "LINE 4 ON" & vbCr)
            Assert.True(TestService.WaitFor(Function() isOn(300, 21)))
        End Using
    End Sub

    <Fact>
    Public Sub TheSavedConfigurationIsReadBackWithTheSameDevicesLinesAndPatchBay()
        Using service As New TestService(Devices(NetworkDevice(), DaqDevice()), PatchBay(Link(300, 1, 0, 9, PatchBayLink.DirectionEnum.OneWayToggle, 300, 2)))
            Dim config As HardwareConfiguration = service.Connect().QueryHardware3()
            Dim vnd As VirtualNetworkDevice = config.Devices.OfType(Of VirtualNetworkDevice).Single
            ' Angle brackets and an ampersand check that descriptions survive XML escaping in the
            ' file.
            vnd.Lines(0).Description = "Studio <1> & mic"
            vnd.Lines(0).ActiveLow = True
            vnd.Lines(1).Color = 255
            vnd.Lines(2).LineType = HardwareLineTypeEnum.Output
            vnd.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Advanced
            vnd.LineCommands.Add(New VNDLineCommand With {.LineNumber = 3, .OnCommand = "A", .OffCommand = "B", .TimeType = VNDLineCommand.LineTimeEnum.Specific,
                                 .Times = New List(Of VNDLineTime) From {New VNDLineTime With {.DayOfWeek = DayOfWeek.Friday, .StartTime = TimeSpan.FromHours(9), .EndTime = TimeSpan.FromHours(17)}}})
            ' Device 0 is disabled, and the comparison after the restart includes availability, so
            ' a disabled device must still be saved and read back.
            config.Devices.Single(Function(d) d.DeviceReference = 0).Availability = AvailabilityEnum.Disabled
            Assert.Equal(HardwareReturnCodeEnum.OK, service.OpenChannel().SetHardwareConfig(config))

            ' The checks below run against the restarted service, through a new connection.
            service.Restart()
            Dim client As Connection = service.Connect()
            Dim read As HardwareConfiguration = client.QueryHardware3()
            ' Flattens each device, ordered by reference, into one string of its type,
            ' availability, description and each line's index, type, description, colour and
            ' ActiveLow, so the two lists compare as text.
            Dim describe = Function(c As HardwareConfiguration) c.Devices.OrderBy(Function(d) d.DeviceReference).Select(
                Function(d) $"{d.DeviceReference} {d.Type} {d.Availability} {d.Description}: " &
                    String.Join(",", d.Lines.Select(Function(l) $"{l.LineIndex}/{l.LineType}/{l.Description}/{l.Color}/{l.ActiveLow}"))).ToList
            Assert.Equal(describe(config), describe(read))
            Dim readVnd As VirtualNetworkDevice = read.Devices.OfType(Of VirtualNetworkDevice).Single
            Assert.Equal(VirtualNetworkDevice.StringMatchEnum.Advanced, readVnd.StringMatchMode)
            Dim command As VNDLineCommand = readVnd.LineCommands.Single
            ' TimeSpan.ToString prints nine hours as 09:00:00, which gives the expected window
            ' text.
            Assert.Equal({"3", "A", "B", "Specific", "Friday 09:00:00-17:00:00"}, {CStr(command.LineNumber), command.OnCommand, command.OffCommand, command.TimeType.ToString, $"{command.Times.Single.DayOfWeek} {command.Times.Single.StartTime}-{command.Times.Single.EndTime}"})

            Dim bay As PatchBay = Nothing
            ' The patch bay comes back through the ByRef argument.
            service.OpenChannel().GetPatchBayConfiguration(bay)
            Dim link As PatchBayLink = bay.Links.Single
            Assert.Equal({300, 1, 0, 9, 300, 2}, {link.Device1Reference, link.Line1Reference, link.Device2Reference, link.Line2Reference, link.ActivationDeviceIndex, link.ActivationLineNumber})
            Assert.Equal(PatchBayLink.DirectionEnum.OneWayToggle, link.Direction)
            ' The link was built with an activation line, and its activation type reads back as
            ' Constrained.
            Assert.Equal(PatchBayLink.ActivationTypeEnum.Constrained, link.ActivationType)
        End Using
    End Sub
End Class
