Imports System.Collections.ObjectModel
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.Threading
Imports GaldeLio.Common5

Partial Public NotInheritable Class HardwareServer

    ''' <summary>
    ''' The path segment of the HTTP listener's address.
    ''' </summary>
    Public Const ServiceBasePath As String = "HardwareService5"

    ''' <summary>
    ''' Reads the profile's configuration (writing a default one when there is none), opens the
    ''' enabled devices, starts the update loop and the HTTP listener, and opens the WCF service on
    ''' the configured TCP port.
    ''' </summary>
    Public Function StartServer(profileName As String) As Boolean
        ___BRDebug.EnterMethod()
        ' The profile name is stored before ReadConfiguration runs, and the log folder is built
        ' before any device opens because each device's Open is given this folder for its log
        ' file.
        mProfileName = profileName
        _logDir = IO.Path.Combine(GetLocalFilesDirectory(profileName), "Hardware Service v5", "Logs")
        mStartTimeUtc = Date.UtcNow
        ' One mutex is created for the whole server and handed to every enabled VirtualNetwork
        ' device in the loop below, so those devices share it.
        mMutex = New Mutex()
        mStoppedEvent = New ManualResetEvent(False)
        MetricsWatcher = New Metrics.ObjectWatcher(Hardware.HardwareServiceName, TimeSpan.FromHours(1))
        mDaqEnabled = DaqTester.IsDaqAvailable

        ' On failure this returns before any device is opened or the listener is started, but the
        ' fields set above keep their new values.
        If Not ReadConfiguration(mProfileName) Then
            ___BRDebug.ExitMethod("Configuration could not be read")
            Return False
        End If
        InitialiseDAQDevices()
        ' Only non-null devices marked Enabled are opened, and each receives the server info
        ' before Open is called.
        For Each d As DeviceBase In mConfig.Devices.Where(Function(d1) d1 IsNot Nothing AndAlso d1.Availability = AvailabilityEnum.Enabled)
            d.ServerInfo = mServerInfo
            If d.Type = HardwareDeviceTypeEnum.VirtualNetwork Then
                DirectCast(d, VirtualNetworkDevice).Mutex = mMutex
            End If
            ' A device that throws while opening is logged and skipped, so one faulty device does
            ' not stop the server from starting.
            Try
                d.Open(_logDir)
            Catch ex As Exception
                ___BRDebug.Append($"Error opening device {d.Description} : {ex.Message}")
            End Try
        Next

        ' The flag is set before the thread starts, so the thread sees it as true from its first
        ' run.
        mbActive = True
        ' As a background thread, the updater does not keep the process alive once foreground
        ' threads end.
        Dim updater As New Thread(AddressOf UpdateThread) With {.IsBackground = True, .Name = "Hardware update"}
        updater.Start()

        StartupHttpListener()

        ' Size limits are set to Integer.MaxValue and the receive timeout to TimeSpan.MaxValue, so
        ' large messages are accepted and idle sessions are not timed out.
        Dim binding As New NetTcpBinding(SecurityMode.None) With {
            .MaxReceivedMessageSize = Integer.MaxValue,
            .ReceiveTimeout = TimeSpan.MaxValue}
        binding.ReaderQuotas.MaxStringContentLength = Integer.MaxValue
        binding.ReaderQuotas.MaxArrayLength = Integer.MaxValue
        ' Passing an instance makes WCF serve every call with this one object, which requires the
        ' service to use single instance mode.
        mServiceHost = New ServiceHost(Me)
        ' With mTCPPort set to 8000, the address is the prefix, the machine name, ":8000" and the
        ' suffix.
        mServiceHost.AddServiceEndpoint(GetType(IHardwareServer), binding, $"{Hardware.ServerAddressPrefix}{My.Computer.Name}:{mTCPPort}{Hardware.ServerAddressSuffix}")
        ' The behaviour is added before Open, because WCF calls ApplyDispatchBehavior while
        ' opening the host.
        mServiceHost.Description.Behaviors.Add(New RemoteEndpointBehavior)
        mServiceHost.Open()

        AddServerLogEntry(Nothing, $"Service started with profile '{profileName}' on port {mTCPPort}", HardwareServerLogEntry.StatusEnum.OK)
        ___BRDebug.ExitMethod()
        Return True
    End Function

End Class

''' <summary>
''' Gives each incoming message a RemoteEndpointMessageProperty with the caller's address and port,
''' taken from the channel, where the transport did not add one.
''' </summary>
Friend NotInheritable Class RemoteEndpointBehavior
    Implements IServiceBehavior, IDispatchMessageInspector

    Public Sub ApplyDispatchBehavior(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior
        ' The same instance becomes the inspector on every endpoint, so it must hold no per-call
        ' state.
        For Each dispatcher As ChannelDispatcher In serviceHostBase.ChannelDispatchers
            For Each endpoint As EndpointDispatcher In dispatcher.Endpoints
                endpoint.DispatchRuntime.MessageInspectors.Add(Me)
            Next
        Next
    End Sub

    Public Function AfterReceiveRequest(ByRef request As Message, channel As IClientChannel, instanceContext As InstanceContext) As Object Implements IDispatchMessageInspector.AfterReceiveRequest
        If Not request.Properties.ContainsKey(RemoteEndpointMessageProperty.Name) AndAlso channel?.RemoteAddress IsNot Nothing Then
            Dim caller As Uri = channel.RemoteAddress.Uri
            ' A Uri host for IPv6 comes bracketed, so "[::1]" is trimmed to "::1" before the
            ' property is built.
            request.Properties.Add(RemoteEndpointMessageProperty.Name, New RemoteEndpointMessageProperty(caller.Host.Trim("["c, "]"c), caller.Port))
        End If
        ' No correlation state is needed because BeforeSendReply does nothing.
        Return Nothing
    End Function

    Public Sub BeforeSendReply(ByRef reply As Message, correlationState As Object) Implements IDispatchMessageInspector.BeforeSendReply
    End Sub

    Public Sub Validate(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase) Implements IServiceBehavior.Validate
    End Sub

    Public Sub AddBindingParameters(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase, endpoints As Collection(Of ServiceEndpoint), bindingParameters As BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters
    End Sub
End Class
