Imports GaldeLio.HardwareServiceCore5
Imports Xunit

Public Class ClientTimeoutTests
    ''' <summary>
    ''' A client that stays silent for 2.5 minutes is dropped and its heartbeat line released,
    ''' while one that pings stays registered. Takes about three minutes.
    ''' </summary>
    <Fact>
    Public Sub ASilentClientIsDroppedAndAPingingOneKept()
        Using service As New TestService(Devices(NetworkDevice()))
            Dim silent As Connection = service.Connect("silent")
            Dim pinging As Connection = service.Connect("pinging")
            Assert.Equal(HardwareReturnCodeEnum.OK, silent.RegisterHeartbeatLine(300, 20))
            Dim references = Function() pinging.AdminQueryStateObject(TestService.AdminPassword).Clients.Select(Function(c) c.TheirConnectionReference).ToList
            Assert.True(TestService.WaitFor(Function()
                                                Assert.True(pinging.Ping())
                                                Threading.Thread.Sleep(5000)
                                                Return Not references().Contains("silent")
                                            End Function, 200))
            Assert.Contains("pinging", references())
            Assert.Equal(HardwareLineStateEnum.Clear, pinging.GetLineState(300, 20))
        End Using
    End Sub
End Class
