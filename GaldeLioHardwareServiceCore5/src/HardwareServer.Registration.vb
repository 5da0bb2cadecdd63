Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports Automation.BDaq
Imports System.Net
Imports System.Timers

Imports GaldeLio.Common5

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

    Private ReadOnly _SrClientsLock As New Object
    Private _SrClients As New List(Of ClientConnectionInfo)
    Public Event ClientUnsubscribe As ClientUnsubscribeEventHandler
    Public Event ClientCommunicationError As ClientCommunicationErrorEventHandler
    Public Event ClientTimedOut As ClientTimedOutEventHandler
    Public Event Faulted As FaultedEventHandler
    Public Event Closed As ClosedEventHandler
    Public WithEvents MetricsWatcher As Metrics.ObjectWatcher
    Friend Shared Property Instance As HardwareServer
    Friend Shared ReadOnly Property LogFileAgeDays As Integer = 31
    Private WithEvents mServiceHost As ServiceModel.ServiceHost
    Private mBadClients As New List(Of ClientConnectionInfo)
    Private mLogEvents As New List(Of HardwareServerLogEntry)
    Private mPatchBay As New PatchBay
    Private _FirstRunStatsSent As Boolean = False

    ''' <summary>
    ''' Calls InitDebug with an empty application name and the process command-line arguments before
    ''' publishing this object through the shared Instance property, so Instance always refers to
    ''' the most recently constructed server.
    ''' </summary>
    Public Sub New()
        Dim AppName As String = ""
        Dim Args As List(Of String) = Environment.GetCommandLineArgs.ToList

        InitDebug(AppName, Args)

        Instance = Me

        ' Each construction starts with an empty client list and a latency setting of 50.
        mClients = New List(Of ClientConnectionInfo)
        mLatency = 50
    End Sub

    ''' <summary>
    ''' The getter hands out the list object itself, so callers that add to it change the server's
    ''' log directly, and the setter replaces the whole list.
    ''' </summary>
    Public Property LogEvents As List(Of HardwareServerLogEntry)
        Get
            Return mLogEvents
        End Get
        Set(value As List(Of HardwareServerLogEntry))
            mLogEvents = value
        End Set
    End Property

    ''' <summary>
    ''' Registers the calling client and returns its handle through iClientHandle. A caller that
    ''' registers again with the same address and connection reference first has its older entry
    ''' removed. It then gets the lowest free handle from 1 to 256, stored with its callback
    ''' channel. Every failure is reported through the return code rather than an exception.
    ''' </summary>
    Public Function Register(ByVal RegistrationKey As String, ByVal YourConnectionReference As String, ByRef iClientHandle As UInteger, ByRef sClientIdKey As String) As HardwareReturnCodeEnum Implements IHardwareServer.Register
        Dim AvailHandle As UInteger
        Dim IsUsed As Boolean

        ' This check runs before EnterMethod, so this early return needs no matching ExitMethod.
        If String.IsNullOrWhiteSpace(YourConnectionReference) Then
            Return HardwareReturnCodeEnum.InvalidParameter
        End If

        EnterMethod()

        ' CompareMethod.Text makes the key comparison case-insensitive, so hex letters in either
        ' case are accepted.
        If StrComp(RegistrationKey, "{ECECA602-9DAB-46F8-8E46-62B24AF38E18}", CompareMethod.Text) <> 0 Then
            Register = HardwareReturnCodeEnum.InvalidRegistrationKey
            ExitMethod(Register.ToString())
            Exit Function
        End If

        ' The 256-client limit matches the 1 to 256 handle range searched below.
        If mClients.Count >= 256 Then
            Register = HardwareReturnCodeEnum.TooManyClients
            ExitMethod(Register.ToString())
            Exit Function
        End If

        Try
            Dim Client As ClientConnectionInfo
            AvailHandle = Hardware.InvalidClientHandle
            IsUsed = False
            ' The caller's address comes from the incoming WCF message properties, and
            ' IPAddress.Parse throws on an unparsable address, which ends in the Catch block with
            ' CommunicationError.
            Dim aClientCommIP As System.ServiceModel.Channels.RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), System.ServiceModel.Channels.RemoteEndpointMessageProperty)
            Dim newIp As New IPEndPoint(Net.IPAddress.Parse(aClientCommIP.Address), aClientCommIP.Port)

            Append("Register request from " & newIp.Address.ToString())
            ' The loop runs backwards because UnRegister removes entries from mClients while it is
            ' being walked.
            For i As Integer = mClients.Count - 1 To 0 Step -1
                ' Only the address string is compared and the port is ignored, so a
                ' re-registration from another port on the same host with the same reference still
                ' replaces the old entry.
                If mClients(i).IPEndpoint.Address.ToString() = newIp.Address.ToString AndAlso mClients(i).TheirConnectionReference = YourConnectionReference Then
                    ' CheckIP is False because the old entry's stored endpoint may carry a
                    ' different port than the current caller.
                    UnRegister(mClients(i).ClientHandle, False)
                End If
            Next

            ' The query is evaluated each time Contains is called, so it always reflects mClients
            ' after the removals above.
            Dim [Handles] = From c In mClients Select c.ClientHandle Order By ClientHandle
            ' The first unused number wins. For example, with handles 1, 2 and 4 in use, j = 3 is
            ' free and becomes the new handle.
            For j As Integer = 1 To 256
                IsUsed = False
                If [Handles].Contains(CUInt(j)) Then
                    IsUsed = True
                End If

                If Not IsUsed Then
                    AvailHandle = CUInt(j)
                    Exit For
                End If
            Next j

            ' AvailHandle keeps Hardware.InvalidClientHandle only when every number from 1 to 256
            ' is taken.
            If AvailHandle = Hardware.InvalidClientHandle Then
                Register = HardwareReturnCodeEnum.TooManyClients
                ExitMethod("Too many clients")
                Exit Function
            End If

            Append("Client handle is " & AvailHandle)

            ' The duplex callback channel of this call is stored with the client so the server can
            ' call it later.
            Dim sb As IHardwareCallback = OperationContext.Current.GetCallbackChannel(Of IHardwareCallback)()

            Append("Registering new client with handle " & AvailHandle & " and ClientKey of " & sClientIdKey)

            ' sClientIdKey is only read here, though it is passed ByRef, so the caller gets back
            ' the value it sent.
            Client = New ClientConnectionInfo(AvailHandle, sb, sClientIdKey)
            Client.IPEndpoint = newIp
            Client.TheirConnectionReference = YourConnectionReference
            mClients.Add(Client)
            AddServerLogEntry(Client, $"{Client.TheirConnectionReference}: Registered", HardwareServerLogEntry.StatusEnum.OK)
            ' LastCommunicationTime starts equal to ConnectTime, so a new client counts as just
            ' heard from.
            Client.ConnectTime = Date.UtcNow
            Client.LastCommunicationTime = Client.ConnectTime
            ' iClientHandle is written only on success, so on every other path the caller's
            ' variable keeps its old value.
            iClientHandle = AvailHandle

            Append("Client is registered with handle " & AvailHandle)
            RaiseEvent ClientRegistered(Me, New HardwareRequestEventArgs(Client.IPEndpoint, AvailHandle))

            Register = HardwareReturnCodeEnum.OK

        Catch ex As Exception
            ' Any exception, including a missing OperationContext, yields CommunicationError and
            ' leaves the client list as it was at the point of failure.
            Register = HardwareReturnCodeEnum.CommunicationError
            Append($"Error registering client: " & ex.Message)
        End Try
        ExitMethod()

    End Function

    ''' <summary>
    ''' Removes the client with the given handle. When CheckIP is True, it also requires the
    ''' caller's endpoint to match the stored one by ModGeneral.CompareTo. Any other handle, or a
    ''' mismatch, gives NotRegistered.
    ''' </summary>
    Public Function UnRegister(ByVal ClientHandle As UInteger, Optional CheckIP As Boolean = True) As HardwareReturnCodeEnum Implements IHardwareServer.UnRegister
        Dim Found As Boolean
        Dim ThisClient As ClientConnectionInfo

        EnterMethod()

        Try
            Found = False
            ThisClient = Nothing
            Dim aClientCommIP As System.ServiceModel.Channels.RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), System.ServiceModel.Channels.RemoteEndpointMessageProperty)
            Dim newIp As New IPEndPoint(Net.IPAddress.Parse(aClientCommIP.Address), aClientCommIP.Port)

            Append("Connection from " & newIp.ToString())


            For Each Client As ClientConnectionInfo In mClients
                If Client.ClientHandle = ClientHandle Then
                    ' With CheckIP set, a handle match whose endpoint does not compare equal is
                    ' skipped, and the search goes on to later entries.
                    If CheckIP = True Then
                        If ModGeneral.CompareTo(Client.IPEndpoint, newIp) = True Then
                            ThisClient = Client
                            Found = True
                            Exit For
                        End If

                    Else
                        ThisClient = Client
                        Found = True
                        Exit For
                    End If

                End If
            Next

            If Not Found Then
                Append("Not registered")
                UnRegister = HardwareReturnCodeEnum.NotRegistered
                ExitMethod()
                Exit Function
            Else
                Append("Found client, unregistering")
                ' Subscriptions and any heartbeat line are released while the client is still in
                ' mClients, before it is removed.
                ThisClient.ClearSubscriptions()
                If ThisClient.HeartbeatLine IsNot Nothing Then
                    Me.UnsetHeartbeatLine(ThisClient.ClientHandle, ThisClient.HeartbeatLine.ServerDeviceIndex, ThisClient.HeartbeatLine.DeviceLineIndex)
                End If
                mClients.Remove(ThisClient)
            End If
            ' The timestamp is written on the already-removed object and is seen only through this
            ' reference and the log entry below.
            ThisClient.LastCommunicationTime = Date.UtcNow

            AddServerLogEntry(ThisClient, $"{ThisClient.TheirConnectionReference}: Unregistered", HardwareServerLogEntry.StatusEnum.OK)

            ' The event carries the removed client's stored endpoint, not the endpoint of the
            ' current caller.
            RaiseEvent ClientUnregistered(Me, New HardwareRequestEventArgs(ThisClient.IPEndpoint, ThisClient.ClientHandle))

            UnRegister = HardwareReturnCodeEnum.OK
        Catch ex As Exception
            Append("Error unregistering: " & ex.Message)
            UnRegister = HardwareReturnCodeEnum.CommunicationError
        End Try
        ExitMethod()
    End Function

    ''' <summary>
    ''' Returns a new configuration holding the current status and every device except DeviceBase2
    ''' and DeviceBase3 instances.
    ''' </summary>
    Public Function QueryHardware() As HardwareConfiguration Implements IHardwareServer.QueryHardware
        EnterMethod()
        ' The result is created before the Try, so an exception returns whatever has been filled
        ' so far, possibly an empty configuration.
        QueryHardware = New HardwareConfiguration
        Try

            Dim aClientCommIP As System.ServiceModel.Channels.RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), System.ServiceModel.Channels.RemoteEndpointMessageProperty)

            Append("Connection from " & aClientCommIP.Address)

            RaiseEvent ClientQueryHardware(Me, New HardwareRequestEventArgs(New IPEndPoint(Net.IPAddress.Parse(aClientCommIP.Address), aClientCommIP.Port), -1))
            QueryHardware.Status = Me.mConfig.Status
            QueryHardware.Devices = (From aDevice In Me.mConfig.Devices Where TypeOf aDevice IsNot DeviceBase2 AndAlso TypeOf aDevice IsNot DeviceBase3).ToList()

        Catch ex As Exception
            Append("Error querying hardware: " & ex.Message)
        Finally
            ExitMethod()
        End Try

    End Function

    ''' <summary>
    ''' Same as QueryHardware, except that only DeviceBase3 instances are excluded, so DeviceBase2
    ''' devices are returned.
    ''' </summary>
    Public Function QueryHardware2() As HardwareConfiguration Implements IHardwareServer.QueryHardware2
        EnterMethod()
        QueryHardware2 = New HardwareConfiguration
        Try

            Dim aClientCommIP As System.ServiceModel.Channels.RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), System.ServiceModel.Channels.RemoteEndpointMessageProperty)

            Append("Connection from " & aClientCommIP.Address)

            RaiseEvent ClientQueryHardware(Me, New HardwareRequestEventArgs(New IPEndPoint(Net.IPAddress.Parse(aClientCommIP.Address), aClientCommIP.Port), -1))
            QueryHardware2.Status = Me.mConfig.Status
            QueryHardware2.Devices = (From aDevice In Me.mConfig.Devices Where TypeOf aDevice IsNot DeviceBase3).ToList()

        Catch ex As Exception
            Append("Error querying hardware: " & ex.Message)
        Finally
            ExitMethod()
        End Try

    End Function

    ''' <summary>
    ''' Unlike the other query methods, this returns mConfig itself, with all devices and no
    ''' filtering, and it does so even when the logging or the event raise fails.
    ''' </summary>
    Public Function QueryHardware3() As HardwareConfiguration Implements IHardwareServer.QueryHardware3
        EnterMethod()

        Try


            Dim aClientCommIP As System.ServiceModel.Channels.RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), System.ServiceModel.Channels.RemoteEndpointMessageProperty)

            Append("Connection from " & aClientCommIP.Address)

            RaiseEvent ClientQueryHardware(Me, New HardwareRequestEventArgs(New IPEndPoint(Net.IPAddress.Parse(aClientCommIP.Address), aClientCommIP.Port), -1))
        Catch ex As Exception
            Append("Error querying hardware: " & ex.Message)
        Finally
            ExitMethod()
        End Try

        Return mConfig

    End Function

    ''' <summary>
    ''' Needs no client handle and raises no event. It returns information only for non-null devices
    ''' whose Availability is Enabled, and an empty list on error.
    ''' </summary>
    Public Function QueryHardwareSlim() As List(Of HardwareDeviceInformation) Implements IHardwareServer.QueryHardwareSlim
        EnterMethod()
        QueryHardwareSlim = New List(Of HardwareDeviceInformation)
        Try

            For Each aDevice In From Dev In Me.mConfig.Devices Where Dev IsNot Nothing AndAlso Dev.Availability = AvailabilityEnum.Enabled
                QueryHardwareSlim.Add(aDevice.GetDeviceInformation)
            Next


        Catch ex As Exception
            Append("Error querying hardware: " & ex.Message)
        Finally
            ExitMethod()
        End Try

    End Function

    ''' <param name="ServiceDeviceNumber">boardnum / device index</param>
    Public Function SetHardwareLine(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer, newState As HardwareLineStateEnum, Duration As TimeSpan) As HardwareReturnCodeEnum Implements IHardwareServer.SetHardwareLine
        ' Sets one line on one device for a registered client. The change itself is done by
        ' InternalSetHardwareLine, and only a successful change is recorded in the client's log.
        EnterMethod()
        Try
            Dim Found As Boolean = False
            Dim ThisClient As ClientConnectionInfo = Nothing
            ' Verify that the client handle has already been established
            For Each Client In mClients
                If Client.ClientHandle = ClientHandle Then
                    Found = True
                    ThisClient = Client
                    ' Any call from a registered client refreshes its LastCommunicationTime, even
                    ' if the line change itself then fails.
                    Client.LastCommunicationTime = Date.UtcNow
                    Exit For
                End If
            Next

            If Not Found Then
                Dim msg As String = "Client handle not registered"
                ExitMethod(msg)
                Return HardwareReturnCodeEnum.NotRegistered
            End If
            ' The handle is passed on as an Integer, together with the device number and line
            ' index exactly as the caller supplied them.
            Dim rc As HardwareReturnCodeEnum = InternalSetHardwareLine(ServiceDeviceNumber, LineNumber, newState, Duration, CInt(ClientHandle))
            If rc = HardwareReturnCodeEnum.OK Then
                ' The device is found by DeviceReference and the line by LineIndex. If either
                ' lookup finds nothing, the change still returns OK but leaves no log entry.
                Dim thisDev As DeviceBase = (From dev As DeviceBase In mConfig.Devices
                                             Where dev.DeviceReference = ServiceDeviceNumber
                                             ).FirstOrDefault
                If thisDev IsNot Nothing Then
                    Dim thisLine As Line = (From theline As Line In thisDev.Lines
                                            Where theline.LineIndex = LineNumber).FirstOrDefault
                    If thisLine IsNot Nothing Then
                        AddClientLogEntry(ThisClient, $"Changed Line '{thisLine.Description}' on device '{thisDev.Description}' to {newState}", HardwareServerLogEntry.StatusEnum.OK)
                    End If
                End If
            End If
            SetHardwareLine = rc

        Catch ex As Exception
            ' Exceptions are turned into CommunicationError without being written to the log.
            SetHardwareLine = HardwareReturnCodeEnum.CommunicationError
        End Try
        ExitMethod()

    End Function


End Class
