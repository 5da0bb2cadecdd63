Imports System.ServiceModel
Imports System.Configuration
Imports Automation.BDaq
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports System.Threading

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer
    Implements IDisposable

    ''' <summary>
    ''' Reads a line's IsOn for a registered client. False comes back for an unregistered handle, a
    ''' missing device or line, and any exception, so callers cannot tell these apart from a line
    ''' that is off. Device Availability is not checked here, unlike in InternalSetHardwareLine and
    ''' SubscribeInternal.
    ''' </summary>
    Public Function GetLineIsOn(ClientHandle As UInteger, ServiceDeviceIndex As Integer, LineIndex As Integer) As Boolean Implements IHardwareServer.GetLineIsOn
        Dim clientIsRegistered As Boolean
        EnterMethod()
        Try
            'Check the client is actually connected
            clientIsRegistered = False
            ' Registration is matched on ClientHandle alone; the caller's remote endpoint is not
            ' compared.
            For Each clientInfo As ClientConnectionInfo In mClients
                If clientInfo.ClientHandle = ClientHandle Then
                    'Client is valid
                    clientIsRegistered = True
                    Exit For
                End If
            Next
            ' Each early exit calls ExitMethod itself and leaves with Exit Function, skipping the
            ' ExitMethod after End Try, so every path traces exactly one exit.
            If Not clientIsRegistered Then
                Const ERRMSG As String = "Client not registered"
                ExitMethod(ERRMSG)
                GetLineIsOn = False
                Exit Function
            End If
            'Create a new event list for this function
            Dim currentEvents As New List(Of HardwareEvent)
            'Get device
            Dim currentDev As DeviceBase = mConfig.Devices.Where(Function(dev) dev.DeviceReference = ServiceDeviceIndex).FirstOrDefault
            ' Devices are matched on DeviceReference with the first match used, the same lookup
            ' the line-setting and subscription methods use.
            If currentDev Is Nothing Then
                ExitMethod("Device " & ServiceDeviceIndex & " is not available")
                GetLineIsOn = False
                Exit Function
            End If
            'Get line(s)
            Dim foundLine As Line = currentDev.Lines.Where(Function(l) l.LineIndex = LineIndex).FirstOrDefault
            ' Only the first line with this LineIndex is read.
            If foundLine Is Nothing Then
                ExitMethod("Line " & LineIndex & " is not available")
                GetLineIsOn = False
                Exit Function
            End If
            'Send line state
            GetLineIsOn = foundLine.IsOn
        Catch ex As Exception
            GetLineIsOn = False
            Append("Error getting line state: " & ex.Message, DebugMode.Normal, DebugIndent.None)
        End Try
        ExitMethod()
    End Function

    ''' <summary>
    ''' Returns a snapshot of server state for an admin caller. A wrong password gives a new, empty
    ''' HardwareServerState rather than an error. The password is compared exactly, case included.
    ''' </summary>
    Public Function AdminQueryStateObject(Password As String) As HardwareServerState Implements IHardwareServer.AdminQueryStateObject
        EnterMethod()
        Dim result As New HardwareServerState
        If Password = AdminPassword Then
            ' SyncLock Me serialises only with other code that locks this instance; it does not
            ' take mMutex, which InternalSetHardwareLine holds while changing line state.
            SyncLock Me
                Try
                    result.StartTime = mStartTimeUtc
                    result.ServerVersion = My.Application.Info.Version
                    ' ToList builds a new list, so the AddRange below adds the _SrClients entries
                    ' to the result without touching mClients.
                    result.Clients = mClients.ToList
                    result.Clients.AddRange(_SrClients)
                    result.ServerEvents = LogEvents.ToList
                Catch ex As Exception
                    ' A failure part way leaves whichever fields were already filled, and that
                    ' partial result is still returned.
                    ReportError("enumerating clients", ex, True)
                End Try
            End SyncLock
        End If
        ExitMethod()
        Return result
    End Function


    ''' <summary>
    ''' Builds the admin status page as one HTML string. A wrong password returns an empty string
    ''' before EnterMethod, so a rejected call leaves no trace. The password test here ignores case,
    ''' because String.Compare is called with True.
    ''' </summary>
    Public Function AdminQueryState(Password As String) As String Implements IHardwareServer.AdminQueryState
        If String.Compare(Password, AdminPassword, True) <> 0 Then
            Return String.Empty
        End If
        EnterMethod()
        Dim resultsHtml As String = ""
        Try
            ' TBLSTART and TBLEND wrap each grey header bar. The same pair is reused for the
            ' service log, for each client and for each network connection.
            Const TBLSTART = "<table cellpadding='0' cellspacing='0' style='width:100%;background-color: lightgray;height:28px;margin:5px;border:0px'>"
            Const TBLEND = "</table>"
            ' count numbers the client divs from 1, giving ids clientDiv1, clientDiv2 and so on.
            ' Each plus button passes its id to ToggleElementExpanded.
            Dim count As Integer = 1
            'This will create a bunch of foldable DIV's based on the events in the LogEvents collection.
            'The client connection ID's and their events will be given a numeric ID.
            'We use embedded base64 images for the + and - buttons to expand and collapse the div's.
            'To use static images (better for caching) set the IMAGE_PLUS_BASE64 and IMAGE_MINUS_BASE64 constants
            'to a URL.
            resultsHtml = "<div style='padding:10px'><div style='width:100%;box-sizing: border-box;'>"
            resultsHtml += "<table cellpadding='0' cellspacing='0' style='width:100%;height:28px;margin:5px'>"
            resultsHtml += "<tr><td align='center' style='background-color: lightgray;text-align:center;background-color:#dddddd'>Service Information</td></tr>"
            resultsHtml += "</table>"
            resultsHtml += "<table><tr><td>Service Start Time:</td><td>" & mStartTimeUtc.ToLocalTime & "</td></tr></table>"
            resultsHtml += TBLSTART
            resultsHtml += "<tr style='background-color: #eeeeee'>"
            ' The plus button toggles serverDiv through the script added at the end. The div
            ' starts hidden with display:none.
            resultsHtml += String.Format("<td style='width:24px;text-align:center'><img src='{0}' onclick=""javascript:ToggleElementExpanded(this, 'serverDiv');""></img></td>", IMAGE_PLUS_BASE64)
            resultsHtml += "<td>Service Event Log</td></tr>"
            resultsHtml += TBLEND
            resultsHtml += "<div id='serverDiv' style='width:80%;display:none;margin:20px'>"
            resultsHtml += "<table cellpadding='0' cellspacing='0' style='width:100%;'>"
            resultsHtml += "<th align='left' style='height:20px'>Timestamp</th>"
            resultsHtml += "<th align='left' style='height:20px'>Client Ref</th>"
            resultsHtml += "<th align='left' style='height:20px'>Client Address</th>"
            resultsHtml += "<th align='left' style='height:20px'>Event</th>"
            ' Newest entries come first, both here and in each client's own table.
            For Each svr As HardwareServerLogEntry In LogEvents.OrderByDescending(Function(v) v.Timestamp)
                resultsHtml += "<tr style='height:18px'>"
                resultsHtml += "<td>" & svr.Timestamp.ToString & "</td>"
                ' Server log entries with no client are shown as coming from the configuration
                ' editor on 127.0.0.1.
                If svr.Client Is Nothing Then
                    resultsHtml += "<td>Configuration Editor</td>"
                    resultsHtml += "<td>127.0.0.1</td>"
                Else
                    ' Connection references and event text go through HtmlEncode before they join
                    ' the markup. Timestamps and the address text are inserted as they are.
                    resultsHtml += "<td>" & Net.WebUtility.HtmlEncode(svr.Client.TheirConnectionReference) & "</td>"
                    Dim userIPV4 As Net.IPAddress = svr.Client.IPEndpoint.Address.MapToIPv4
                    Dim userIP As String
                    If Net.IPAddress.IsLoopback(userIPV4) Then
                        userIP = "localhost"
                    Else
                        userIP = userIPV4.ToString
                    End If
                    resultsHtml += "<td>" & userIP & "</td>"
                End If
                resultsHtml += "<td>" & Net.WebUtility.HtmlEncode(svr.EventText) & "</td>"
                resultsHtml += "</tr>"
            Next
            resultsHtml += "</table>"
            'Close the server div
            resultsHtml += "</div>"

            'Client info
            resultsHtml += "<p></p>"
            resultsHtml += "<table><tr><td>Client connections:</td></tr></table>"
            ' These hidden images serve only as sources. The script copies their src into a button
            ' when it expands or collapses a div.
            resultsHtml += String.Format("<img id='plusImage' style='display:none;' src='{0}'></img>", IMAGE_PLUS_BASE64)
            resultsHtml += String.Format("<img id='minusImage' style='display:none;' src='{0}'></img>", IMAGE_MINUS_BASE64)

            For Each cli As ClientConnectionInfo In mClients
                resultsHtml += TBLSTART
                resultsHtml += "<tr style='background-color: #eeeeee'>"
                ' The format string ends mid-attribute, so count is concatenated after it to
                ' complete 'clientDivN' and close the onclick handler.
                resultsHtml += String.Format("<td style='width:24px;text-align:center'><img src='{0}' onclick=""javascript:ToggleElementExpanded(this, 'clientDiv", IMAGE_PLUS_BASE64) & count & "');""></img></td>"
                resultsHtml += "<td>" & Net.WebUtility.HtmlEncode(cli.TheirConnectionReference) & "</td></tr>"
                resultsHtml += TBLEND
                'Create a div to hold the client events
                resultsHtml += "<div id='clientDiv" & count & "' style='width:80%;display:none;margin:20px'>"
                resultsHtml += "<table cellpadding='0' cellspacing='0' style='width:100%;'>"
                resultsHtml += "<th align='left' style='height:20px'>Timestamp</th>"
                resultsHtml += "<th align='left' style='height:20px'>Event</th>"
                For Each cliEvent As HardwareServerLogEntry In cli.LogEvents.OrderByDescending(Function(v) v.Timestamp)
                    resultsHtml += "<tr style='height:18px'>"
                    resultsHtml += "<td>" & cliEvent.Timestamp.ToString & "</td>"
                    resultsHtml += "<td>" & Net.WebUtility.HtmlEncode(cliEvent.EventText) & "</td>"
                    resultsHtml += "</tr>"
                Next
                ' A client with no events still gets one row saying so, so its div is never empty
                ' when expanded.
                If cli.LogEvents.Count = 0 Then
                    resultsHtml += "<tr style='height:18px'>"
                    resultsHtml += "<td>There are no events for this client.</td>"
                    resultsHtml += "</tr>"
                End If
                resultsHtml += TBLEND
                resultsHtml += "</div>"
                ' Incremented once per client so that ids stay unique among the client divs.
                count += 1
            Next

            'Connections to the virtual network devices
            For Each dev In mConfig.Devices.Where(Function(d)
                                                      ' Only enabled VirtualNetwork devices are listed.
                                                      ' The DirectCast below relies on this Type check to
                                                      ' hold a VirtualNetworkDevice.
                                                      Return d IsNot Nothing AndAlso d.Type = HardwareDeviceTypeEnum.VirtualNetwork AndAlso d.Availability = AvailabilityEnum.Enabled
                                                  End Function)
                resultsHtml += "<p></p>"
                Dim vn As VirtualNetworkDevice = DirectCast(dev, VirtualNetworkDevice)
                'Get connected clients from the device
                Dim theDevClients As List(Of Net.Sockets.Socket) = vn.ConnectedClients
                ' A device with no connections adds only the empty paragraph above, with no
                ' heading.
                If theDevClients Is Nothing OrElse theDevClients.Count = 0 Then Continue For
                resultsHtml += String.Format("<table><tr><td>{0} connections:</td></tr></table>", Net.WebUtility.HtmlEncode(vn.Description))
                For Each ep As Net.Sockets.Socket In theDevClients
                    resultsHtml += TBLSTART
                    resultsHtml += "<tr style='background-color: #eeeeee'>"
                    ' RemoteEndPoint is cast to IPEndPoint. Any exception here, as anywhere in the
                    ' Try, discards the whole page and returns an empty string.
                    Dim userIPV4 As Net.IPAddress = DirectCast(ep.RemoteEndPoint, Net.IPEndPoint).Address.MapToIPv4
                    Dim userIP As String
                    If Net.IPAddress.IsLoopback(userIPV4) Then
                        userIP = "localhost"
                    Else
                        userIP = userIPV4.ToString
                    End If
                    resultsHtml += "<td>" & userIP & "</td></tr></table>"
                    ' Each connection gets a hidden div holding the header row of an event table
                    ' and no data rows.
                    resultsHtml += "<div id='clientDiv" & count & "' style='width:80%;display:none;margin:20px'>"
                    resultsHtml += "<table cellpadding='0' cellspacing='0' style='width:100%;'>"
                    resultsHtml += "<th align='left' style='height:20px'>Timestamp</th>"
                    resultsHtml += "<th align='left' style='height:20px'>Event</th>"
                    resultsHtml += "<th align='left' style='height:20px'>Device</th>"
                    resultsHtml += "<th align='left' style='height:20px'>Line</th>"
                    resultsHtml += "<th align='left' style='height:20px'>Line State</th>"
                    resultsHtml += "</table>"
                    resultsHtml += "</div>"
                    resultsHtml += "</table>"
                Next
            Next

            'Close divs
            resultsHtml += "</div></div>"

            'Wrap in body
            Dim xdoc As XElement = <html>
                                       <body style="margin:0px;padding:0px;font-family:Tahoma;font-size:9pt;">BRSVCBODY</body>
                                       <script type="text/javascript">
                       function ToggleElementExpanded(imgElement, divElementId)
                       {
                       var el = document.getElementById(divElementId);
                       if (el.style.display == "none")
                       {
                       el.style.display = "inline";
                       imgElement.src = document.getElementById("minusImage").src;
                       }
                       else
                       {
                       el.style.display = "none";
                       imgElement.src = document.getElementById("plusImage").src;
                       }
                       }
                       </script>
                                   </html>
            ' The body holds a placeholder because a string put into an XML literal would be
            ' escaped as text. Replacing BRSVCBODY after ToString inserts the built markup as raw
            ' HTML. The DOCTYPE is prepended by hand because XElement cannot hold it.
            resultsHtml = "<!DOCTYPE html>" & xdoc.ToString.Replace("BRSVCBODY", resultsHtml)
        Catch ex As Exception
            ' Any failure returns an empty string, the same result as a wrong password.
            resultsHtml = ""
            Append("Exception in AdminQueryState: " & ex.Message, DebugMode.Normal, DebugIndent.None)
        End Try
        ExitMethod()
        Return resultsHtml
    End Function

    ''' <summary>
    ''' Lists the state of every line on enabled devices for an admin caller. A wrong password,
    ''' compared exactly, gives an empty list, and so does a configuration with no enabled devices.
    ''' </summary>
    Public Function GetAllLineStates(Password As String) As List(Of CurrentLineState) Implements IHardwareServer.GetAllLineStates
        Dim allStates As New List(Of CurrentLineState)
        If Password <> AdminPassword Then Return allStates
        Dim devs = mConfig.Devices.Where(Function(dev) dev IsNot Nothing AndAlso dev.Availability = AvailabilityEnum.Enabled)
        If devs IsNot Nothing AndAlso devs.Count <> 0 Then
            For Each dev In devs
                ' Lines whose State equals OutputState.Unknown are left out.
                Dim lns = dev.Lines.Where(Function(theLine) theLine.State <> OutputState.Unknown)
                If lns IsNot Nothing AndAlso lns.Count <> 0 Then
                    ' Each line becomes a new CurrentLineState filled by Copy, so the returned
                    ' list holds CurrentLineState objects rather than the server's Line objects.
                    allStates.AddRange(lns.Select(Function(ln)
                                                      Dim newLineState As New CurrentLineState
                                                      newLineState.Copy(ln)
                                                      Return newLineState
                                                  End Function))
                End If
            Next
        End If
        Return allStates
    End Function

    ''' <summary>
    ''' Marks a registered client as a monitoring subscriber. Callers over WCF must be local. A call
    ''' with no OperationContext, such as an in-process call, skips the address check.
    ''' </summary>
    Public Function SubscribeToMonitoring(ClientHandle As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.SubscribeToMonitoring
        EnterMethod()
        'Verify caller
        If OperationContext.Current IsNot Nothing Then
            'Pull client information out of the context
            Dim cliContext As System.ServiceModel.Channels.RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), System.ServiceModel.Channels.RemoteEndpointMessageProperty)
            Dim clientIP As Net.IPAddress = Nothing
            ' A remote address that cannot be parsed returns InternalError rather than
            ' PermissionDenied.
            If Not Net.IPAddress.TryParse(cliContext.Address, clientIP) Then
                ExitMethod($"Could not parse client address of '{cliContext.Address}'")
                Return HardwareReturnCodeEnum.InternalError
            End If
            Dim clientEndpoint As New Net.IPEndPoint(clientIP, cliContext.Port)
            'Get client address and verify that it is the local machine
            If Not Net.IPAddress.IsLoopback(clientEndpoint.Address) AndAlso Not Net.Dns.GetHostEntry(My.Computer.Name).AddressList.Contains(clientEndpoint.Address) Then
                ExitMethod("Client address is not local, exiting")
                Return HardwareReturnCodeEnum.PermissionDenied
            End If
        End If
        'Check number of connected clients
        If mClients.Count >= 256 Then
            Dim ec As HardwareReturnCodeEnum = HardwareReturnCodeEnum.TooManyClients
            ExitMethod(ec.ToString)
            Return ec
        End If
        'Check that the client is registered
        Dim ClientRegistered As Boolean = False
        Dim foundClient As ClientConnectionInfo = Nothing
        For Each clientInfo As ClientConnectionInfo In mClients
            If clientInfo.ClientHandle = ClientHandle Then
                ' Monitoring calls also refresh the client's LastCommunicationTime.
                clientInfo.LastCommunicationTime = DateTime.UtcNow
                foundClient = clientInfo
                ClientRegistered = True
                Exit For
            End If
        Next
        If Not ClientRegistered Then
            'Something really strange has happened
            Const ERRMSG = "Client handle not found"
            ExitMethod(ERRMSG)
            Return HardwareReturnCodeEnum.NotRegistered
        Else
            ' Subscribing twice just sets the flag again and adds another log entry. No
            ' AlreadySubscribed code is returned.
            foundClient.SubscribesToMonitoring = True
            AddServerLogEntry(foundClient, $"{foundClient.TheirConnectionReference}: Subscribed to Monitoring", HardwareServerLogEntry.StatusEnum.OK)
        End If
        ExitMethod()
        Return HardwareReturnCodeEnum.OK
    End Function

    ''' <summary>
    ''' Clears the monitoring flag for a registered client. Unlike SubscribeToMonitoring, it does
    ''' not check the client count. It runs inside a Try, so a failed DNS lookup becomes
    ''' CommunicationError.
    ''' </summary>
    Public Function UnsubscribeFromMonitoring(ClientHandle As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.UnsubscribeFromMonitoring
        EnterMethod()
        Try
            'Verify caller
            If OperationContext.Current IsNot Nothing Then
                'Pull client information out of the context
                Dim cliContext As System.ServiceModel.Channels.RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), System.ServiceModel.Channels.RemoteEndpointMessageProperty)
                Dim clientIP As Net.IPAddress = Nothing
                If Not Net.IPAddress.TryParse(cliContext.Address, clientIP) Then
                    ExitMethod($"Could not parse client address of '{cliContext.Address}'")
                    Return HardwareReturnCodeEnum.InternalError
                End If
                Dim clientEndpoint As New Net.IPEndPoint(clientIP, cliContext.Port)
                'Get client address and verify that it is the local machine
                Dim hostEntries As Net.IPHostEntry = Net.Dns.GetHostEntry(My.Computer.Name)
                Dim localMachine As Boolean = Net.IPAddress.IsLoopback(clientEndpoint.Address)
                For Each ip As Net.IPAddress In hostEntries.AddressList
                    If ip.ToString.ToLower = clientEndpoint.Address.ToString.ToLower Then
                        'Is the local machine
                        localMachine = True
                        Exit For
                    End If
                Next
                If Not localMachine Then
                    ExitMethod("Client address is not local, exiting")
                    Return HardwareReturnCodeEnum.PermissionDenied
                End If
            End If
            'Check if client is registered as a client
            Dim ClientRegistered As Boolean = False
            Dim foundClient As ClientConnectionInfo = Nothing
            For Each clientInfo As ClientConnectionInfo In mClients
                If clientInfo.ClientHandle = ClientHandle Then
                    ClientRegistered = True
                    foundClient = clientInfo
                    Exit For
                End If
            Next
            If Not ClientRegistered Then
                Dim ec As HardwareReturnCodeEnum = HardwareReturnCodeEnum.NotRegistered
                ExitMethod(ec.ToString)
                Return ec
            Else
                foundClient.SubscribesToMonitoring = False
                AddServerLogEntry(foundClient, $"{foundClient.TheirConnectionReference}: Unsubscribed from Monitoring", HardwareServerLogEntry.StatusEnum.OK)
            End If
            ' The null-conditional covers the in-process case with no OperationContext. The trace
            ' then reads "Unsubscribe request from " with no address.
            Dim ctxtProp As System.ServiceModel.Channels.RemoteEndpointMessageProperty = DirectCast(OperationContext.Current?.IncomingMessageProperties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), System.ServiceModel.Channels.RemoteEndpointMessageProperty)
            ExitMethod("Unsubscribe request from " & ctxtProp?.Address)
            Return HardwareReturnCodeEnum.OK
        Catch ex As Exception
            Append("Error unsubscribing from monitoring: " & ex.Message, DebugMode.Normal, DebugIndent.None)
            ' Normal paths return before End Try, so the ExitMethod below runs only after an
            ' exception. The function then returns CommunicationError.
            UnsubscribeFromMonitoring = HardwareReturnCodeEnum.CommunicationError
        End Try
        ExitMethod()
    End Function

    ''' <summary>
    ''' IDisposable
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Sub Dispose(disposing As Boolean)
        ' disposedValue is set even when disposing is False, so a later Dispose(True) does
        ' nothing.
        If Not Me.disposedValue Then
            If disposing Then
                'Tidy up managed objects
                If mStoppedEvent IsNot Nothing Then mStoppedEvent.Dispose()
                If mServiceHost IsNot Nothing Then
                    ' Closing the host raises mServiceHost.Closed, which this class forwards as
                    ' its own Closed event.
                    mServiceHost.Close()
                End If
                DaqNaviDevices.TerminateDevices()
                If mStoppedEvent IsNot Nothing Then mStoppedEvent.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub
    ''' <summary>
    ''' IDisposable
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Forwards the host as sender, whereas Faulted below passes this server instead.
    ''' </summary>
    Private Sub mServiceHost_Closed(sender As Object, e As EventArgs) Handles mServiceHost.Closed
        RaiseEvent Closed(sender, e)
    End Sub

    Private Sub mServiceHost_Closing(sender As Object, e As EventArgs) Handles mServiceHost.Closing
    End Sub

    ''' <summary>
    ''' Faulted is re-raised with this server as sender and empty arguments; the host's own
    ''' arguments are dropped.
    ''' </summary>
    Private Sub mServiceHost_Faulted(sender As Object, e As EventArgs) Handles mServiceHost.Faulted
        RaiseEvent Faulted(Me, EventArgs.Empty)
    End Sub

    Private Sub mServiceHost_Opened(sender As Object, e As EventArgs) Handles mServiceHost.Opened
    End Sub

    Private Sub mServiceHost_Opening(sender As Object, e As EventArgs) Handles mServiceHost.Opening
    End Sub

    ''' <summary>
    ''' Each MetricsWatcher timer tick sends one statistics event tagged as periodic after the
    ''' first.
    ''' </summary>
    Private Sub MetricsWatcher_Timer(sender As ObjectWatcher, e As ObjectWatcher.TimerElapsedEventArgs) Handles MetricsWatcher.Timer
        SendMetricsStatistics()
    End Sub

    ''' <summary>
    ''' Reports device and connection counts to MetricsWatcher. It returns at once when no watcher
    ''' is assigned. An exception is only traced, so a failure before TrackEvent sends nothing.
    ''' </summary>
    Public Sub SendMetricsStatistics()
        If MetricsWatcher Is Nothing Then Return
        Try
            Dim stringProperties As New Dictionary(Of String, String)
            Dim numericProperties As New Dictionary(Of String, Double)
            ' The flag flips before the event is sent, so only the first call is tagged firstRun,
            ' even if that call fails later.
            If Not _FirstRunStatsSent Then
                stringProperties.Add("reason", "firstRun")
                _FirstRunStatsSent = True
            Else
                stringProperties.Add("reason", "periodic")
            End If
            'Count by devices
            Dim devCount As Integer = 0
            Dim vndDeviceUdpSendCount As Integer = 0
            Dim vndDeviceUdpListenCount As Integer = 0
            Dim vndDeviceTcpSendCount As Integer = 0
            Dim vndDeviceTcpListenCount As Integer = 0
            Dim deviceTypesDict As New Dictionary(Of HardwareDeviceTypeEnum, Integer)
            ' Example: two enabled VirtualNetwork devices, one with UDP send and TCP listen on,
            ' give devicesCount 2, deviceTypesCount.VirtualNetwork 2, vndDeviceUdpSendCount 1 and
            ' vndDeviceTcpListenCount 1. Disabled devices are counted nowhere.
            For Each dev In mConfig.Devices.Where(Function(theDevice) theDevice IsNot Nothing AndAlso theDevice.Availability = AvailabilityEnum.Enabled)
                devCount += 1
                If deviceTypesDict.ContainsKey(dev.Type) Then
                    deviceTypesDict(dev.Type) += 1
                Else
                    deviceTypesDict.Add(dev.Type, 1)
                End If
                Select Case dev.Type
                    Case HardwareDeviceTypeEnum.VirtualNetwork
                        Dim vn As VirtualNetworkDevice = DirectCast(dev, VirtualNetworkDevice)
                        If vn.UdpSendEnabled Then vndDeviceUdpSendCount += 1
                        If vn.UdpListenEnabled Then vndDeviceUdpListenCount += 1
                        ' TcpConnectEnabled is reported under vndDeviceTcpSendCount.
                        If vn.TcpConnectEnabled Then vndDeviceTcpSendCount += 1
                        If vn.TcpListenEnabled Then vndDeviceTcpListenCount += 1
                End Select
            Next
            numericProperties.Add("devicesCount", devCount)
            'Separate client connections into local v remote
            Dim cliLocalCount As Integer = 0
            Dim cliRemoteCount As Integer = 0
            For Each cli As ClientConnectionInfo In mClients
                'Service monitor connections are not counted
                If cli.TheirConnectionReference.EndsWith(" - Service Monitor") Then Continue For
                Dim localAddresses As List(Of String) = Net.Dns.GetHostEntry(Net.Dns.GetHostName).AddressList.Select(Function(ip) ip.ToString).ToList
                localAddresses.Add("127.0.0.1")
                localAddresses.Add("::1")
                If localAddresses.Distinct.ToList.Contains(cli.IPEndpoint.Address.ToString) Then
                    cliLocalCount += 1
                Else
                    cliRemoteCount += 1
                End If
            Next
            'Add to metrics
            With numericProperties
                .Add("localConnectionCount", cliLocalCount)
                .Add("remoteConnectionCount", cliRemoteCount)
                .Add("vndDeviceUdpSendCount", vndDeviceUdpSendCount)
                .Add("vndDeviceUdpListenCount", vndDeviceUdpListenCount)
                .Add("vndDeviceTcpSendCount", vndDeviceTcpSendCount)
                .Add("vndDeviceTcpListenCount", vndDeviceTcpListenCount)
                For Each item In deviceTypesDict
                    ' Key names come from the enum's ToString, giving one key per device type
                    ' present, such as deviceTypesCount.VirtualNetwork.
                    .Add($"deviceTypesCount.{item.Key.ToString}", item.Value)
                Next
            End With
            MetricsWatcher.TrackEvent("DeviceConnections.Statistics", stringProperties, numericProperties)
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Always returns OK and hands back mPatchBay as it stands. No client handle or password is
    ''' checked.
    ''' </summary>
    Public Function GetPatchBayConfiguration(ByRef config As PatchBay) As HardwareReturnCodeEnum Implements IHardwareServer.GetPatchBayConfiguration
        config = mPatchBay
        Return HardwareReturnCodeEnum.OK
    End Function

End Class
