Imports System.IO
Imports System.Threading
Imports GaldeLio.HardwareServiceCore5
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the real service in this process with a profile of its own, written before it starts.
''' </summary>
Public NotInheritable Class TestService
    Implements IDisposable

    Public Const RegistrationKey As String = "{ECECA602-9DAB-46F8-8E46-62B24AF38E18}"
    Public Const AdminPassword As String = "{8E78D5F0-B4F3-4744-9F2F-65007F36E7A6}"

    Public ReadOnly Property ProfileName As String
    Public Property Server As HardwareServer
    Private ReadOnly _connections As New List(Of Connection)
    Private ReadOnly _factories As New List(Of ServiceModel.ChannelFactory)

    ''' <summary>
    ''' Starts the service; devicesXml, when given, is the devices element of the configuration.
    ''' </summary>
    Public Sub New(Optional devicesXml As XElement = Nothing, Optional patchBayXml As XElement = Nothing, Optional profile As String = Nothing)
        ProfileName = If(profile, "Tests" & Guid.NewGuid.ToString("N").Substring(0, 8))
        If devicesXml IsNot Nothing Then
            Directory.CreateDirectory(Path.GetDirectoryName(ConfigFile))
            Dim config As XElement = <galdeLio.HardwareService5>
                                         <tcpPort>12542</tcpPort>
                                         <latency>50</latency>
                                         <%= devicesXml %>
                                         <%= patchBayXml %>
                                     </galdeLio.HardwareService5>
            File.WriteAllText(ConfigFile, config.ToString)
        End If
        ResetSignalR()
        Server = New HardwareServer
        Assert.True(Server.StartServer(ProfileName))
    End Sub

    ''' <summary>
    ''' Stops the service and starts a new one on the same profile.
    ''' </summary>
    Public Sub Restart()
        Server.StopServer()
        ResetSignalR()
        Server = New HardwareServer
        Assert.True(Server.StartServer(ProfileName))
    End Sub

    ''' <summary>
    ''' SignalR disposes its shared resolver when a listener stops; a service started later in
    ''' the same process needs a fresh one.
    ''' </summary>
    Private Shared Sub ResetSignalR()
        Microsoft.AspNet.SignalR.GlobalHost.DependencyResolver = New Microsoft.AspNet.SignalR.DefaultDependencyResolver()
    End Sub

    Public ReadOnly Property ConfigFile As String
        Get
            Return Path.Combine(Hardware.ProfilePath(ProfileName).Replace("\", "/"), "Hardware Service v5", "HardwareService5.xml")
        End Get
    End Property

    ''' <summary>
    ''' A client connected to the service the way the client programs connect.
    ''' </summary>
    Public Function Connect(Optional reference As String = "Tests") As Connection
        Dim client As New Connection(reference)
        client.Server.Address = My.Computer.Name
        client.Server.Port = Hardware.DefaultPort
        Assert.Equal(HardwareReturnCodeEnum.OK, client.Connect())
        _connections.Add(client)
        Return client
    End Function

    ''' <summary>
    ''' A raw channel to the service, as the configuration app opens one.
    ''' </summary>
    Public Function OpenChannel(Optional via As Uri = Nothing) As IHardwareServer
        Dim binding As New ServiceModel.NetTcpBinding(ServiceModel.SecurityMode.None) With {.MaxReceivedMessageSize = 512000}
        Dim address As New ServiceModel.EndpointAddress($"net.tcp://{My.Computer.Name}:{Hardware.DefaultPort}/GaldeLio.HardwareService5")
        Dim factory As New ServiceModel.DuplexChannelFactory(Of IHardwareServer)(New Connection("raw"), binding, address)
        _factories.Add(factory)
        Return factory.CreateChannel(address, If(via, address.Uri))
    End Function

    ''' <summary>
    ''' Waits until the condition holds, for at most five seconds.
    ''' </summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Double = 5) As Boolean
        Dim limit As Date = Date.UtcNow.AddSeconds(seconds)
        While Date.UtcNow < limit
            If condition() Then Return True
            Thread.Sleep(50)
        End While
        Return condition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each client In _connections
            client.Disconnect()
        Next
        For Each factory In _factories
            factory.Abort()
        Next
        Server.StopServer()
        Directory.Delete(Hardware.ProfilePath(ProfileName).Replace("\", "/"), True)
    End Sub
End Class
