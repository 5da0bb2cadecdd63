Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.IO
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports Automation.BDaq
Imports System.Threading

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, AutomaticSessionShutdown:=True, ConcurrencyMode:=ConcurrencyMode.Reentrant, IncludeExceptionDetailInFaults:=True, MaxItemsInObjectGraph:=2147483647)> _
Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer
    Implements IDisposable
    Private Const IMAGE_PLUS_BASE64 As String = "data:image/bmp;base64,Qk0yAQAAAAAAADYAAAAoAAAACQAAAAkAAAABABgAAAAAAAAAAADEDgAAxA4AAAAAAAAAAAAAvLu6kZGRkZGRkZGRkZGRkZGRkZGRkZGRvLu6/5GRkePj4+Pj4+Pj4+Pj4+Pj4+Pj4+Pj45GRkf+RkZHj4+Pj4+Pj4+NyQinj4+Pj4+Pj4+ORkZH/kZGR7O3t7O3t7O3tckIp7O3t7O3t7O3tkZGR/5GRkfv7+qdjS6djS6djS6djS6djS/v7+pGRkf+RkZH7+/r7+/r7+/pyQin7+/r7+/r7+/qRkZH/kZGR/Pz8/Pz8/Pz8ckIp/Pz8/Pz8/Pz8kZGR/5GRkfz8/Pz8/Pz8/Pz8/Pz8/Pz8/Pz8/JGRkf+8u7qRkZGRkZGRkZGRkZGRkZGRkZGRkZG8u7r/"
    Private Const IMAGE_MINUS_BASE64 As String = "data:image/bmp;base64,Qk0yAQAAAAAAADYAAAAoAAAACQAAAAkAAAABABgAAAAAAAAAAADEDgAAxA4AAAAAAAAAAAAAvLu6kZGRkZGRkZGRkZGRkZGRkZGRkZGRvLu6/5GRkePj4+Pj4+Pj4+Pj4+Pj4+Pj4+Pj45GRkf+RkZHj4+Pj4+Pj4+Pj4+Pj4+Pj4+Pj4+ORkZH/kZGR7O3t7O3t7O3t7O3t7O3t7O3t7O3tkZGR/5GRkezt7adjS6djS6djS6djS6djS+zt7ZGRkf+RkZH7+/r7+/r7+/r7+/r7+/r7+/r7+/qRkZH/kZGR+/v6+/v6+/v6+/v6+/v6+/v6+/v6kZGR/5GRkfv7+vv7+vv7+vv7+vv7+vv7+vv7+pGRkf+8u7qRkZGRkZGRkZGRkZGRkZGRkZGRkZG8u7r/"
    Private Const AdminPassword As String = "{8E78D5F0-B4F3-4744-9F2F-65007F36E7A6}"
    ''' <summary>
    ''' Defines how many minutes we leave a client registered without it calling or getting a call for
    ''' </summary>
    Public Const ClientExpiryTimeoutMins As Single = 2.5
    Public Event ClientRegistered As ClientRegisteredEventHandler
    Public Event ClientUnregistered As ClientUnregisteredEventHandler
    Public Event ClientQueryHardware As ClientQueryHardwareEventHandler
    Public Event ClientSetHardwareLine As ClientSetHardwareLineEventHandler
    Public Event ClientSubscribe As ClientSubscribeEventHandler

    Private mStartTimeUtc As DateTime
    Private mTCPPort As UInt16
    Private mLatency As UInt16 ' (ms)
    Private mbActive As Boolean
    Private mUpdateTimer As System.Timers.Timer
    Private mProfileName As String ' The name of the XML file provided when running the exe. E.g. "HardwareServer.FMUSB1.xml"
    Private mConfig As HardwareConfiguration
    Private mClients As List(Of ClientConnectionInfo)

    ' Used to shutdown the server in a timely manner when it is closed
    Private mStoppedEvent As ManualResetEvent

    Private mDaqEnabled As Boolean ' To protect against a possible access exception on a closed context in Daq
    Private mServerInfo As ServerInfo

    ' Used for my special BMCM hardware
    Private mBMCMUSBPIODevices As List(Of DeviceBase)

    ' The patch bay

    ' The mutex
    Private mMutex As Mutex
    ''' <summary>
    ''' Log Path I hold in member object
    ''' </summary>
    Dim _logDir As String
    Private disposedValue As Boolean

    Public Const HARDCORE_SR_PORT As Integer = 9180
    Private _WebAppHost As IDisposable

#Region "Client registration over HTTP / Hybrid Mode / WebRTC"

    ''' <summary>
    ''' Register over HTTP
    ''' </summary>
    ''' <param name="sClientIdKey">added this so SR Client Connection Info data class could be enriched</param>
    ''' <param name="ipAddress">Caller IP Address</param>
    ''' <remarks>This is also duplicated name with the hybrid version. Ensure the registration key is the same one used in the hybrid method.</remarks>
    Public Function RegisterHttp(RegistrationKey As String, YourConnectionReference As String, sClientIdKey As String, ipAddress As String) As ClientRegistrationResult

        Dim result As New ClientRegistrationResult
        ' 1. Check the registration key
        If String.IsNullOrWhiteSpace(YourConnectionReference) Then
            result.Result = HardwareReturnCodeEnum.InvalidParameter
            Return result
        End If

        Const enterExitDebugMode As DebugMode = DebugMode.Normal

        Call EnterMethod2(enterExitDebugMode, "", "RegisterHttp", "D:\Developer\Repos\Hardware5\HardwareServiceCore5\HardwareServerHttp.vb", 19)

        ' CompareMethod.Text makes the key comparison case-insensitive.
        If StrComp(RegistrationKey, "{ECECA602-9DAB-46F8-8E46-62B24AF38E18}", CompareMethod.Text) <> 0 Then
            result.Result = HardwareReturnCodeEnum.InvalidRegistrationKey
            Call ExitMethod(result.Result.ToString)
            Return result
        End If
        ' 2. Check the number of clients, reject if over 256
        SyncLock _SrClientsLock
            ' This cap matches the 1 to 256 handle range below.
            If _SrClients.Count >= 256 Then
                result.Result = HardwareReturnCodeEnum.TooManyClients
                Call ExitMethod(result.Result.ToString)
                Return result
            End If
            Try
                ' 3. Create a combined list of clients and bad clients and workout a handle to use
                Const invalidClientHandle As UInt32 = Hardware.InvalidClientHandle
                Dim clientHandle As UInt32 = invalidClientHandle
                Dim inUse As Boolean = False
                Call Append("Register request from HTTP " & ipAddress, DebugMode.Normal, DebugIndent.None)
                ' first thought is to see if SR client has been here already and if we find it remove it.
                ' This covers the problem of the SR Client having lost connection and trying to reconnect.
                For i As Integer = _SrClients.Count - 1 To 0 Step -1
                    If Not _SrClients(i).TheirConnectionReference = YourConnectionReference Then
                        Continue For
                    End If
                    UnregisterHttp(_SrClients(i).TheirConnectionReference)
                Next
                ' which handles are currently used
                Dim usedHandles As List(Of ClientConnectionInfo) = (From m As ClientConnectionInfo In mClients Select m).ToList()
                usedHandles.AddRange(_SrClients)
                Dim sortedHandles = (From c In usedHandles Select handle = c.ClientHandle Order By handle Ascending).ToList()
                ' Take the lowest free handle in 1 to 256, and 0 is never issued. For example,
                ' with handles 1, 2 and 4 taken, the new client gets 3.
                For i As Int32 = 1 To 256
                    inUse = False
                    If sortedHandles.Contains(CUInt(i)) Then
                        inUse = True
                    End If
                    If Not inUse Then
                        clientHandle = CUInt(i)
                        Exit For
                    End If
                Next
                ' The 256 count check covers only _SrClients, so handles already held by mClients
                ' can still use up the whole range and leave the sentinel in place.
                If clientHandle = invalidClientHandle Then
                    ' Shouldn't get to here but just in case
                    result.Result = HardwareReturnCodeEnum.TooManyClients
                    Call ExitMethod("Too many clients")
                    Return result
                End If
                Call Append("HTTP Client handle is " & clientHandle, DebugMode.Normal, DebugIndent.None)
                Call Append("Registering new HTTP client with handle " & clientHandle & " and ConnectionReference of " & YourConnectionReference, DebugMode.Normal, DebugIndent.None)
                ' 4. Create the client information and add to the client list
                Dim newClient As ClientConnectionInfo = New ClientConnectionInfo(clientHandle, Nothing, sClientIdKey)
                ' IPAddress.Parse throws on a null or malformed address. The Catch turns that into
                ' CommunicationError before the client is added. Port 0 is used because no caller
                ' port is recorded.
                newClient.IPEndpoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ipAddress), 0)
                newClient.TheirConnectionReference = YourConnectionReference
                ' Record the connect time and last contact time - in future last contact time will be automatically updated
                newClient.ConnectTime = DateTime.UtcNow                    ' Record the time the client connected
                newClient.LastCommunicationTime = newClient.ConnectTime    ' Record the time the client last contacted us
                Call Append("HTTP Client is registered with handle " & clientHandle, DebugMode.Normal, DebugIndent.None)
                _SrClients.Add(newClient)
                ' 6. Create server log entry
                AddServerLogEntry(newClient, String.Format("{0}: Registered via HTTP", newClient.TheirConnectionReference), HardwareServerLogEntry.StatusEnum.OK)
                ' Handlers run on this thread while _SrClientsLock is still held.
                RaiseEvent ClientRegistered(Me, New HardwareRequestEventArgs(newClient.IPEndpoint, clientHandle, ""))
                ' This information is only used on the SR Post Office
                result.ClientHandle = CInt(clientHandle)
                result.Result = HardwareReturnCodeEnum.OK
            Catch ex As Exception
                result.Result = HardwareReturnCodeEnum.CommunicationError
                Call ReportError("registering http client", ex, True)
            End Try
            ' The normal exit is logged inside the lock. The early returns above log through
            ' ExitMethod instead.
            Call ExitMethod2(enterExitDebugMode, "", "RegisterHttp", "D:\Developer\Repos\Hardware5\HardwareServiceCore5\HardwareServerHttp.vb", 107)
        End SyncLock
        Return result

    End Function

    ''' <summary>
    ''' Unregister a client that connected over HTTP
    ''' </summary>
    Public Function UnregisterHttp(connectionReference As String) As HardwareReturnCodeEnum

        Const enterExitDebugMode As DebugMode = DebugMode.Normal
        Call EnterMethod2(enterExitDebugMode, $"connectionReference:{connectionReference}", "UnregisterHttp", "D:\Developer\Repos\Hardware5\HardwareServiceCore5\HardwareServerHttp.vb", 116)

        SyncLock _SrClientsLock
            Try
                ' GetSrClientByConnectionReference takes the same lock again, which is allowed on
                ' the owning thread.
                Dim client As ClientConnectionInfo = GetSrClientByConnectionReference(connectionReference)
                If client IsNot Nothing Then
                    Call Append("Found HTTP client, unregistering", DebugMode.Normal, DebugIndent.None)
                    ' Remove from client and subscription lists
                    client.ClearSubscriptions()
                    ' Reset the heartbeat line
                    If client.HeartbeatLine IsNot Nothing Then
                        ' Release the client's heartbeat line before its record leaves the list,
                        ' so the line is not left driven for a client that has gone.
                        UnsetHeartbeatLine(client.ClientHandle, client.HeartbeatLine.ServerDeviceIndex, client.HeartbeatLine.DeviceLineIndex)
                    End If
                    _SrClients.Remove(client)
                Else
                    Call Append("Not registered", DebugMode.Normal, DebugIndent.None)
                    ' Returning here still runs the Finally exit log and releases the lock.
                    Return HardwareReturnCodeEnum.NotRegistered
                End If

                ' 2. Special case for SR - timestamp datasource record
                client.LastCommunicationTime = DateTime.UtcNow ' Record the time the client last contacted us

                ' 3. Create server log entry
                AddServerLogEntry(client, String.Format("{0}: Unregistered", client.TheirConnectionReference), HardwareServerLogEntry.StatusEnum.OK)
                RaiseEvent ClientUnregistered(Me, New HardwareRequestEventArgs(client.IPEndpoint, client.ClientHandle, ""))
                Return HardwareReturnCodeEnum.OK
            Catch ex As Exception
                Call ReportError("unregistering http client", ex, True)
                Return HardwareReturnCodeEnum.CommunicationError
            Finally
                Call ExitMethod2(enterExitDebugMode, "", "UnregisterHttp", "D:\Developer\Repos\Hardware5\HardwareServiceCore5\HardwareServerHttp.vb", 162)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Set line - for GaldeLio.HardwareService.ServerClient (HTTP Version)
    ''' </summary>
    Friend Function SetHardwareLineHttp(clientReference As String,
                                   deviceReference As Integer,
                                   lineIndex As Integer,
                                   newState As HardwareLineStateEnum,
                                   pulseDuration As TimeSpan) _
                                As HardwareReturnCodeEnum
        ' 1. Check the clientConnectionReference
        ' 2. Check that client is subscribed to this device
        ' 3. Check that device is available
        ' 4. Check that the line exists
        ' 6. Queue the request onto the device's queue & wait for completion
        Dim client As ClientConnectionInfo = GetSrClientByConnectionReference(clientReference)
        ' An unknown caller gets NotSubscribed here, not NotRegistered as in SubscribeHttp and
        ' UnsubscribeHttp.
        If client Is Nothing Then
            Return HardwareReturnCodeEnum.NotSubscribed
        End If
        ' Subscriptions are keyed on Item1, the device reference. Item2 is always 0 for
        ' subscriptions made over HTTP.
        If (From s As Tuple(Of Integer, Integer) In client.Subscriptions Where s.Item1 = deviceReference).FirstOrDefault() Is Nothing Then
            Return HardwareReturnCodeEnum.NotSubscribed
        End If
        Dim device = (From d As DeviceBase In mConfig.Devices Where d.DeviceReference = deviceReference).FirstOrDefault
        If device Is Nothing Then
            Return HardwareReturnCodeEnum.DeviceNotAvailable
        End If
        If device.Availability <> AvailabilityEnum.Enabled Then
            Return HardwareReturnCodeEnum.DeviceNotAvailable
        End If
        Dim line = (From l As Line In device.Lines Where l.LineIndex = lineIndex).FirstOrDefault
        If line Is Nothing Then
            Return HardwareReturnCodeEnum.LineNotAvailable
        End If
        ' The change is logged before the line is set, so the entry is written whatever
        ' InternalSetHardwareLine returns.
        AddClientLogEntry(client, String.Format("Changed Line '{0}' on device '{1}' to {2}",
                                                            line.Description,
                                                            device.Description,
                                                            newState.ToString),
                                                            HardwareServerLogEntry.StatusEnum.OK)
        Return InternalSetHardwareLine(deviceReference, lineIndex, newState, pulseDuration, -1)
    End Function

    ''' <summary>
    ''' The lock covers only the search. The returned record is used by callers after it is
    ''' released.
    ''' </summary>
    Private Function GetSrClientByConnectionReference(connectionReference As String) As ClientConnectionInfo
        SyncLock _SrClientsLock
            Return (From c As ClientConnectionInfo In _SrClients Where c.TheirConnectionReference = connectionReference).FirstOrDefault
        End SyncLock
    End Function

    Friend Function SubscribeHttp(clientReference As String, deviceReference As Integer) As HardwareReturnCodeEnum
        ' 1. Check device exists and is available
        ' 2. Check client is registered
        ' 3. Check client is not already subscribed
        Dim device = (From d As DeviceBase In mConfig.Devices Where d.DeviceReference = deviceReference).FirstOrDefault
        If device Is Nothing Then
            Return HardwareReturnCodeEnum.DeviceNotAvailable
        End If
        If device.Availability <> AvailabilityEnum.Enabled Then
            Return HardwareReturnCodeEnum.DeviceNotAvailable
        End If
        Dim client As ClientConnectionInfo = GetSrClientByConnectionReference(clientReference)
        If client Is Nothing Then
            Return HardwareReturnCodeEnum.NotRegistered
        End If
        ' A duplicate is refused, so a client holds at most one subscription per device through
        ' this path, and UnsubscribeHttp only needs to remove the first match.
        If (From s As Tuple(Of Integer, Integer) In client.Subscriptions Where s.Item1 = deviceReference).FirstOrDefault IsNot Nothing Then
            Return HardwareReturnCodeEnum.AlreadySubscribed
        End If
        ' The subscription is added without any lock. It relies on one client not subscribing from
        ' two threads at once.
        client.Subscriptions.Add(New Tuple(Of Integer, Integer)(deviceReference, 0))
        Return HardwareReturnCodeEnum.OK
    End Function

    Friend Function UnsubscribeHttp(clientReference As String, deviceReference As Integer) As HardwareReturnCodeEnum

        Dim client As ClientConnectionInfo = GetSrClientByConnectionReference(clientReference)
        If client Is Nothing Then
            Return HardwareReturnCodeEnum.NotRegistered
        End If
        ' Only the first matching tuple is removed. One call clears the subscription because
        ' SubscribeHttp never adds a second.
        Dim subscriptions = (From s As Tuple(Of Integer, Integer) In client.Subscriptions Where s.Item1 = deviceReference).FirstOrDefault
        If subscriptions Is Nothing Then
            Return HardwareReturnCodeEnum.NotSubscribed
        End If
        client.Subscriptions.Remove(subscriptions)
        Return HardwareReturnCodeEnum.OK
    End Function

    ''' <summary>
    ''' Gets the lines state
    ''' </summary>
    Friend Function GetLineStateHttp(clientReference As String,
                                    deviceReference As Integer,
                                    lineIndex As Integer) As HardwareLineStateEnum

        ' Every failure returns Invalid, so callers cannot tell an unknown client, missing
        ' subscription, missing device or missing line apart.
        Dim client As ClientConnectionInfo = GetSrClientByConnectionReference(clientReference)
        If client Is Nothing Then
            Return HardwareLineStateEnum.Invalid
        End If
        If (From s As Tuple(Of Integer, Integer) In client.Subscriptions Where s.Item1 = deviceReference).FirstOrDefault Is Nothing Then
            Return HardwareLineStateEnum.Invalid
        End If
        ' Availability is not checked here, so lines on a device that is not enabled can still be
        ' read.
        Dim device = (From d As DeviceBase In mConfig.Devices Where d.DeviceReference = deviceReference).FirstOrDefault
        If device Is Nothing Then
            Return HardwareLineStateEnum.Invalid
        End If
        Dim line = (From l As Line In device.Lines Where l.LineIndex = lineIndex).FirstOrDefault
        If line Is Nothing Then
            Return HardwareLineStateEnum.Invalid
        End If
        Return line.State

    End Function

#End Region

End Class
