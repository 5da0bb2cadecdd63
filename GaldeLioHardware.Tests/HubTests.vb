Imports System.Collections.Concurrent
Imports GaldeLio.HardwareServiceCore5
Imports Microsoft.AspNet.SignalR.Client
Imports Xunit

''' <summary>
''' Each job of the SignalR hub, from the .NET SignalR client on this machine.
''' </summary>
Public Class HubTests

    ''' <summary>
    ''' Wraps one SignalR connection to the service's hub for a test; it is connected as soon as it
    ''' is constructed, and Dispose closes it.
    ''' </summary>
    Private NotInheritable Class HubClient
        Implements IDisposable
        Public ReadOnly Connection As New HubConnection($"http://localhost:{HardwareServer.HARDCORE_SR_PORT}/{HardwareServer.ServiceBasePath}/")
        Public ReadOnly Hub As IHubProxy = Connection.CreateHubProxy("HardcoreManager")
        ''' <summary>
        ''' Filled by HardwareEvents pushes on SignalR's receive thread while the test reads it,
        ''' hence a concurrent queue; it is never cleared, so checks see everything received since
        ''' connecting.
        ''' </summary>
        Public ReadOnly Events As New ConcurrentQueue(Of HardwareEvent)
        ''' <summary>
        ''' Set by the ServiceTerminating push; tests poll it rather than wait on a signal.
        ''' </summary>
        Public Terminated As Boolean

        Public Sub New()
            ' Both handlers are attached before Start, because the .NET SignalR client subscribes
            ' a proxy only to the events that have handlers when the connection starts; the key
            ' argument of HardwareEvents is ignored.
            Hub.On(Of String, List(Of HardwareEvent))("HardwareEvents", Sub(key, events) events.ForEach(AddressOf Me.Events.Enqueue))
            Hub.On("ServiceTerminating", Sub() Terminated = True)
            ' Blocks until connected, so a test can invoke hub methods straight after constructing
            ' the client.
            Connection.Start().Wait()
        End Sub

        ''' <summary>
        ''' Invokes a hub method and blocks for the reply; every reply comes wrapped in an
        ''' ObjectResult, whose Result holds the value and whose ExceptionMessage holds a failure
        ''' text.
        ''' </summary>
        Public Function [Call](Of T)(method As String, ParamArray args() As Object) As ObjectResult(Of T)
            Return Hub.Invoke(Of ObjectResult(Of T))(method, args).Result
        End Function

        ''' <summary>
        ''' Registers over HTTP under the given reference; the key defaults to the valid test key,
        ''' so a test passes another key only to check rejection.
        ''' </summary>
        Public Function Register(reference As String, Optional key As String = TestService.RegistrationKey) As ClientRegistrationResult
            Return [Call](Of ClientRegistrationResult)("RegisterHttp", key, reference, "id", "").Result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    <Fact>
    Public Sub WebClientsRegisterPingAndUnregister()
        Using service As New TestService(Devices(NetworkDevice())), client As New HubClient
            Dim registration As ClientRegistrationResult = client.Register("web")
            Assert.Equal(HardwareReturnCodeEnum.OK, registration.Result)
            ' The first registration on a fresh service receives handle 1.
            Assert.Equal(1, registration.ClientHandle)
            Assert.Equal(HardwareReturnCodeEnum.InvalidRegistrationKey, client.Register("web2", "wrong").Result)
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Call(Of HardwareReturnCodeEnum)("PingHttp", registration.ClientHandle).Result)
            Dim state As HardwareServerState = service.Connect().AdminQueryStateObject(TestService.AdminPassword)
            ' The hub registration appears among the WCF admin view's clients, with its address
            ' recorded as loopback because the connection targets localhost.
            Assert.Contains(state.Clients, Function(c) c.TheirConnectionReference = "web" AndAlso c.IPEndpoint.Address.Equals(Net.IPAddress.Loopback))

            Assert.Equal(HardwareReturnCodeEnum.OK, client.Call(Of HardwareReturnCodeEnum)("UnregisterHttp", "web").Result)
            ' Unregistering the same reference a second time returns NotRegistered.
            Assert.Equal(HardwareReturnCodeEnum.NotRegistered, client.Call(Of HardwareReturnCodeEnum)("UnregisterHttp", "web").Result)
        End Using
    End Sub

    <Fact>
    Public Sub ASubscribedWebClientReceivesItsDevicesEvents()
        Using service As New TestService(Devices(NetworkDevice(), DaqDevice())), client As New HubClient
            client.Register("web")
            ' Subscribing needs a registered reference, and "nobody" was never registered.
            Assert.Equal(HardwareReturnCodeEnum.NotRegistered, client.Call(Of HardwareReturnCodeEnum)("SubscribeToDevice", "nobody", 300).Result)
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Call(Of HardwareReturnCodeEnum)("SubscribeToDevice", "web", 300).Result)
            SendTcp(VndTcpPort, "LINE 6 ON" & vbCr)
            service.Connect().SetHardwareLine(0, 9, HardwareLineStateEnum.Set, TimeSpan.Zero)
            Assert.True(TestService.WaitFor(Function() client.Events.Any(Function(e) e.ServiceDeviceIndex = 300 AndAlso e.DeviceLineIndex = 6 AndAlso e.IsOn)))
            Assert.DoesNotContain(client.Events, Function(e) e.ServiceDeviceIndex = 0)

            Assert.Equal(HardwareReturnCodeEnum.OK, client.Call(Of HardwareReturnCodeEnum)("UnsubscribeFromDevice", "web", 300).Result)
            SendTcp(VndTcpPort, "LINE 7 ON" & vbCr)
            Threading.Thread.Sleep(500)
            Assert.DoesNotContain(client.Events, Function(e) e.DeviceLineIndex = 7)
        End Using
    End Sub

    <Fact>
    Public Sub AWebClientWritesAndReadsTheLinesOfItsDevice()
        Using service As New TestService(Devices(NetworkDevice())), client As New HubClient
            client.Register("web")
            ' Writing a line requires a subscription to its device, so the same write is refused
            ' before subscribing.
            Assert.Equal(HardwareReturnCodeEnum.NotSubscribed, client.Call(Of HardwareReturnCodeEnum)("WriteLineState", "web", 300, 17, HardwareLineStateEnum.Set, TimeSpan.Zero).Result)
            client.Call(Of HardwareReturnCodeEnum)("SubscribeToDevice", "web", 300)
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Call(Of HardwareReturnCodeEnum)("WriteLineState", "web", 300, 17, HardwareLineStateEnum.Set, TimeSpan.Zero).Result)
            Assert.Equal(HardwareLineStateEnum.Set, client.Call(Of HardwareLineStateEnum)("ReadLineState", "web", 300, 17).Result)
            ' Reading for an unknown reference yields the Invalid line state, not an error code.
            Assert.Equal(HardwareLineStateEnum.Invalid, client.Call(Of HardwareLineStateEnum)("ReadLineState", "nobody", 300, 17).Result)
            Assert.Equal(HardwareReturnCodeEnum.LineNotAvailable, client.Call(Of HardwareReturnCodeEnum)("WriteLineState", "web", 300, 99, HardwareLineStateEnum.Set, TimeSpan.Zero).Result)
        End Using
    End Sub

    <Fact>
    Public Sub WebClientsListDevicesLinesAndStates()
        Using service As New TestService(Devices(NetworkDevice())), client As New HubClient
            ' Set through WCF before any hub call, so the hub's listing must reflect changes made
            ' by other clients.
            service.Connect().SetHardwareLine(300, 18, HardwareLineStateEnum.Set, TimeSpan.Zero)
            Assert.Equal({300}, client.Call(Of List(Of HardwareDeviceInformation))("GetDevices").Result.Select(Function(d) d.Reference))
            Dim lines As List(Of HardwareLineInformation) = client.Call(Of List(Of HardwareLineInformation))("GetLines", 300).Result
            Assert.Equal(24, lines.Count)
            Assert.Equal("Line 18", lines.Single(Function(l) l.Index = 18).Description)
            Dim states As List(Of HardwareEvent) = client.Call(Of List(Of HardwareEvent))("GetDeviceState", 300).Result
            Assert.Equal(24, states.Count)
            Assert.True(states.Single(Function(e) e.DeviceLineIndex = 18).IsOn)

            ' An unknown device gives no list; the error text arrives in ExceptionMessage instead.
            Dim missing As ObjectResult(Of List(Of HardwareLineInformation)) = client.Call(Of List(Of HardwareLineInformation))("GetLines", 999)
            Assert.Null(missing.Result)
            Assert.Equal("Device Not Available", missing.ExceptionMessage)
        End Using
    End Sub

    <Fact>
    Public Sub WebClientsAreToldWhenTheServiceStops()
        Using service As New TestService(Devices(NetworkDevice())), client As New HubClient
            service.Server.StopServer()
            Assert.True(TestService.WaitFor(Function() client.Terminated))
        End Using
    End Sub
End Class
