' Routes hardware line events to clients and through the patch bay, and handles expiry and
' shutdown of client connections. DoPatchBay applies each patch bay link to the incoming events,
' changes the linked lines, and feeds the resulting events back into itself until no more links
' fire. UpdateClients sends events to WCF callback clients, filtered by what each has subscribed
' to, and then to SignalR groups keyed by device reference. Clients whose callback fails are
' collected in mBadClients, and CheckClientsAlive closes and removes them along with any that have
' timed out. StopServer tears everything down in a fixed order and always flushes the Serilog log.
Imports System.ServiceModel
Imports System.Threading
Imports System.Net
Imports System.Xml.Serialization
Imports System.Collections.Concurrent
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel.Description
Imports System.Security
Imports Automation.BDaq

Imports Serilog
Imports GaldeLio.Common5
Imports System.Data
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

    ' This class implements both a WCF service and a self-hosted HTTP server with SignalR
    ' Clients can connect using either a WCF client proxy or standard HTTPS using SignalR Client libraries
    ' The patch bay is now implemented.

#Region "Server to Client communication"
    ' Code to send commands from the server to the client


    Private Sub DoPatchBay(ByVal newEvents As List(Of HardwareEvent))
        ' Cycle through all the events looking to see if any should be patched

        If (mPatchBay Is Nothing) OrElse (mPatchBay.Links.Count = 0) OrElse (newEvents Is Nothing) OrElse (newEvents.Count = 0) Then
            ' Nothing to do without links or events; this empty-list exit is also what ends the
            ' recursion once a pass patches nothing.
            Exit Sub
        End If

        ' Events produced by this pass, fed back through DoPatchBay so that chains of links (A
        ' drives B, B drives C) propagate.
        Dim patchedEvents As New List(Of HardwareEvent)

        ' Every link is tested against every event, so one event can drive several links.
        For Each patch In mPatchBay.Links
            For Each ev In newEvents
                ' Match state is reset for each link/event pair so a previous pair's devices never
                ' leak into this one.
                Dim PatchFound As Boolean = False
                Dim sourceDevice As DeviceBase = Nothing
                Dim sourceLineId As Integer = -1
                Dim patchedDevice As DeviceBase = Nothing
                Dim patchedLineId As Integer = -1

                ' A TwoWay link is checked from its second side first. Either way,
                ' sourceDevice is the device that raised the event and patchedDevice is the
                ' device being driven.
                If (patch.Direction = PatchBayLink.DirectionEnum.TwoWay) AndAlso (patch.Device2Reference = ev.ServiceDeviceIndex) AndAlso (patch.Line2Reference = ev.DeviceLineIndex) Then
                    ' Devices are looked up by DeviceReference and the first match wins; an
                    ' unknown reference gives Nothing, which the check before the line lookup
                    ' rejects.
                    sourceDevice = mConfig.Devices.Where(Function(d As DeviceBase) d.DeviceReference = patch.Device2Reference).FirstOrDefault
                    patchedDevice = mConfig.Devices.Where(Function(d As DeviceBase) d.DeviceReference = patch.Device1Reference).FirstOrDefault
                    sourceLineId = patch.Line2Reference
                    patchedLineId = patch.Line1Reference
                    PatchFound = True
                End If

                ' For OneWay, OneWayPulse and OneWayToggle only this side-1 test can match, so
                ' events on side 2 are ignored; the PatchFound guard keeps a TwoWay match from
                ' being overwritten.
                If (PatchFound = False) AndAlso (patch.Device1Reference = ev.ServiceDeviceIndex) AndAlso (patch.Line1Reference = ev.DeviceLineIndex) Then
                    sourceDevice = mConfig.Devices.Where(Function(d As DeviceBase) d.DeviceReference = patch.Device1Reference).FirstOrDefault
                    patchedDevice = mConfig.Devices.Where(Function(d As DeviceBase) d.DeviceReference = patch.Device2Reference).FirstOrDefault
                    sourceLineId = patch.Line1Reference
                    patchedLineId = patch.Line2Reference
                    PatchFound = True
                End If

                If PatchFound AndAlso (sourceDevice IsNot Nothing) AndAlso (patchedDevice IsNot Nothing) Then
                    ' Lines are matched by LineIndex against the line references stored in the
                    ' link; a missing line on either side skips the link.
                    Dim eventLine As Line = sourceDevice.Lines.Where(Function(l As Line) l.LineIndex = sourceLineId).FirstOrDefault
                    Dim patchedLine As Line = patchedDevice.Lines.Where(Function(l As Line) l.LineIndex = patchedLineId).FirstOrDefault

                    If (eventLine IsNot Nothing) AndAlso (patchedLine IsNot Nothing) Then
                        ' If destination line is activated by another line the first check that the line is active
                        If patch.ActivationType = PatchBayLink.ActivationTypeEnum.Constrained Then
                            ' A constrained link fires only while the activation line is Set;
                            ' Continue For moves on to the next event for this same link.
                            Dim sourceCheckDevice As DeviceBase = mConfig.Devices.Where(Function(d As DeviceBase) d.DeviceReference = patch.ActivationDeviceIndex).FirstOrDefault
                            If sourceCheckDevice Is Nothing Then
                                Continue For
                            End If

                            Dim sourceCheckLine As Line = sourceCheckDevice.Lines.Where(Function(l As Line) l.LineIndex = patch.ActivationLineNumber).FirstOrDefault
                            ' Only Set satisfies the constraint; Flash, Pulse or Clear on the
                            ' activation line block the patch.
                            If (sourceCheckLine Is Nothing) OrElse (sourceCheckLine.State <> HardwareLineStateEnum.Set) Then
                                Continue For ' Constraint not satisfied
                            End If

                        End If


                        'Now we make the changes depending on the patch direction. Some for OneWay an TwoWay, others differ for OneWay Pulse, Toggle

                        Select Case patch.Direction
                            Case PatchBayLink.DirectionEnum.OneWay, PatchBayLink.DirectionEnum.TwoWay
                                ' The patched line mirrors the event: on becomes Set, off becomes
                                ' Clear. A patched event is logged and recorded only when
                                ' ChangeLineState returns True.
                                If patchedDevice.ChangeLineState(patchedLine, ev.IsOn, If(ev.IsOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)) Then
                                    ___BRDebug.Append(String.Format("Patching ""{0}"" line {1} to ""{2}"" line {3}", sourceDevice.Description, eventLine.Description, patchedDevice.Description, patchedLine.Description), DebugMode.Normal, DebugIndent.None)
                                    ' The new event is built from the patched device and line
                                    ' after the change, so it carries the updated state.
                                    patchedEvents.Add(New HardwareEvent(patchedDevice, patchedLine, mServerInfo))

                                End If
                            Case PatchBayLink.DirectionEnum.OneWayPulse
                                ' Pulse links act only while the source line is currently Set,
                                ' Flash or Pulse; a Clear source line does nothing, so release
                                ' edges never pulse.
                                Select Case eventLine.State
                                    Case HardwareLineStateEnum.Set, HardwareLineStateEnum.Flash, HardwareLineStateEnum.Pulse
                                        If ev.NewState = HardwareLineStateEnum.Flash Or eventLine.IsOn Then

                                            ' PulseEnd is set before the state change so it is in
                                            ' place when the line enters Pulse; an event at time t
                                            ' gives a pulse ending at t plus one second, in local
                                            ' time.
                                            patchedLine.PulseEnd = Now.AddSeconds(1.0)
                                            If patchedDevice.ChangeLineState(patchedLine, True, HardwareLineStateEnum.Pulse) Then
                                                ___BRDebug.Append(String.Format("Patching ""{0}"" line {1} to ""{2}"" line {3}", sourceDevice.Description, eventLine.Description, patchedDevice.Description, patchedLine.Description), DebugMode.Normal, DebugIndent.None)
                                                patchedEvents.Add(New HardwareEvent(patchedDevice, patchedLine, mServerInfo))

                                            End If
                                        End If
                                End Select

                            Case PatchBayLink.DirectionEnum.OneWayToggle
                                ' Toggle links use the same trigger rule as pulse links, so each
                                ' qualifying event flips the patched line once.
                                Select Case eventLine.State
                                    Case HardwareLineStateEnum.Set, HardwareLineStateEnum.Flash, HardwareLineStateEnum.Pulse
                                        If ev.NewState = HardwareLineStateEnum.Flash Or eventLine.IsOn Then

                                            Dim newState As HardwareLineStateEnum
                                            Dim newIsOn As Boolean

                                            ' Any on state (Flash, Pulse, Set) toggles to
                                            ' Clear/off, and Clear toggles to Set/on.
                                            Select Case patchedLine.State
                                                Case HardwareLineStateEnum.Flash
                                                    newState = HardwareLineStateEnum.Clear
                                                    newIsOn = False
                                                Case HardwareLineStateEnum.Pulse
                                                    newState = HardwareLineStateEnum.Clear
                                                    newIsOn = False
                                                Case HardwareLineStateEnum.Set
                                                    newState = HardwareLineStateEnum.Clear
                                                    newIsOn = False
                                                Case HardwareLineStateEnum.Clear
                                                    newState = HardwareLineStateEnum.Set
                                                    newIsOn = True
                                            End Select

                                            If patchedDevice.ChangeLineState(patchedLine, newIsOn, newState) Then
                                                ___BRDebug.Append(String.Format("Patching ""{0}"" line {1} to ""{2}"" line {3}", sourceDevice.Description, eventLine.Description, patchedDevice.Description, patchedLine.Description), DebugMode.Normal, DebugIndent.None)
                                                patchedEvents.Add(New HardwareEvent(patchedDevice, patchedLine, mServerInfo))

                                            End If
                                        End If
                                End Select

                        End Select

                    End If
                End If
            Next
        Next
        ' Recurses on the events this pass created; an empty list returns at once through the
        ' guard at the top.
        DoPatchBay(patchedEvents)

    End Sub

    ''' <summary>
    ''' Adds to the client's own log under a lock on Me, the same lock used by AddServerLogEntry.
    ''' </summary>
    Friend Sub AddClientLogEntry(ByRef client As ClientConnectionInfo, text As String, status As HardwareServerLogEntry.StatusEnum)

        SyncLock Me
            client.LogEvents.Add(New HardwareServerLogEntry(text, status, Nothing))

            ' Sorting newest first and taking 200 caps the log: with 201 entries the oldest is
            ' dropped. The list is replaced by a new one each time and ends up ordered newest
            ' first.
            client.LogEvents = client.LogEvents.OrderByDescending(Function(c) c.Timestamp).Take(200).ToList
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same 200-entry, newest-first cap as the client log, but on the server-wide LogEvents,
    ''' recording which client the entry concerns.
    ''' </summary>
    Friend Sub AddServerLogEntry(ByRef client As ClientConnectionInfo, text As String, status As HardwareServerLogEntry.StatusEnum)

        SyncLock Me
            LogEvents.Add(New HardwareServerLogEntry(text, status, client))

            LogEvents = LogEvents.OrderByDescending(Function(c) c.Timestamp).Take(200).ToList
        End SyncLock
    End Sub

    Private Sub UpdateClients(ByRef events As List(Of HardwareEvent))
        ' A Nothing list, an empty list, or a list whose first element is Nothing sends nothing.
        If (events IsNot Nothing) AndAlso (events.FirstOrDefault IsNot Nothing) Then
            Try

                ' First we send updates by direct WCF connections

                Dim newEvents As New List(Of HardwareEvent)
                ' The events are copied into a separate list, and the WCF filtering and the
                ' SignalR grouping both work from this copy.
                newEvents.AddRange(events)

                For index As Integer = 0 To mClients.Count - 1
                    Dim filteredEvents As List(Of HardwareEvent)

                    ' Monitoring clients get every event. Other clients only get events for the
                    ' lines they subscribed to.
                    If mClients(index).SubscribesToMonitoring Then
                        filteredEvents = newEvents
                    Else
                        ' Each event is kept if the client subscribes to that device index and
                        ' line index pair.
                        filteredEvents = newEvents.Where(Function(ev) mClients(index).SubscribesToLine(ev.ServiceDeviceIndex, ev.DeviceLineIndex)).ToList

                    End If


                    ' Clients with nothing to receive are skipped, and their LastCommunicationTime
                    ' is not refreshed.
                    If filteredEvents.FirstOrDefault IsNot Nothing Then
                        Try

                            ___BRDebug.Append("Sending " & filteredEvents.Count & " events to " & mClients(index).IPEndpoint.Address.ToString & ":" & mClients(index).IPEndpoint.Port.ToString & " ClientKey:" & mClients(index).ClientIdKey, DebugMode.Maximum, DebugIndent.None)
                            mClients(index).Callback.HardwareEvents(mClients(index).ClientIdKey, filteredEvents)
                            ' A successful send refreshes the time that CheckClientsAlive compares
                            ' against ClientExpiryTimeoutMins.
                            mClients(index).LastCommunicationTime = DateTime.UtcNow
                            ___BRDebug.Append("Sent events OK", DebugMode.Maximum, DebugIndent.None)
                        Catch ex2 As Exception
                            ___BRDebug.Append("Error sending events to " & mClients(index).IPEndpoint.Address.ToString & " : " & ex2.Message, DebugMode.Maximum, DebugIndent.None)

                            ' A failed client stays in mClients for the rest of this loop; it is
                            ' only marked bad here, and CheckClientsAlive later closes it and
                            ' removes it.
                            RaiseEvent ClientCommunicationError(Me, New HardwareRequestEventArgs(mClients(index).IPEndpoint, mClients(index).ClientHandle, ex2.Message))

                            ' The Equals scan keeps a client from being added to mBadClients twice
                            ' when several sends fail before the next check.
                            Dim alreadyBad As Boolean = False
                            For Each badClient As ClientConnectionInfo In mBadClients
                                If badClient.Equals(mClients(index)) Then
                                    alreadyBad = True
                                    Exit For
                                End If
                            Next
                            If Not alreadyBad Then
                                mBadClients.Add(mClients(index))
                            End If
                        End Try
                    End If
                Next

                ' Entirely separately send updates to all non-WCF clients (JavaScript, Smartphone, OnAir HTTP, .. )
                ' to update their controls

                Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of HardcoreManager, IHardwareCallback)()

                ' Group all events by device (HardwareEvents depends on this being the case)
                Dim grouped = From ev In newEvents Group ev By deviceReference = ev.ServiceDeviceIndex Into Group

                ' Device groups are sent in parallel, each to the SignalR group named by the
                ' device reference as an invariant string (device 3 goes to group "3"), with an
                ' empty client key.
                For Each grp In grouped.AsParallel
                    ' Send updates to all web clients that currently have devices registed using RegisterDevice()
                    hubContext.Clients.Group(ModGeneral.ToInvariantString(grp.deviceReference)).HardwareEvents("", grp.Group.ToList)
                Next
            Catch ex As Exception
                ' Per-client WCF failures are caught inside the loop; an exception anywhere else
                ' abandons the rest of this update and is only logged.
                ___BRDebug.Append("Error updating clients: " & ex.Message & ":" & ex.StackTrace, DebugMode.Maximum, DebugIndent.None)
                ' Don't bother the user
            End Try
        End If

    End Sub


#End Region

#Region "Initialisation and termination"

    Private Sub InitialiseDAQDevices()
        ___BRDebug.EnterMethod()
        ' DAQNavi devices are initialised only when the library is present, and the whole
        ' configured device list is passed in.
        If DaqTester.IsDaqAvailable Then
            ___BRDebug.Append("Advantech DAQNavi is available", DebugMode.Normal, DebugIndent.None)

            DaqNaviDevices.InitialiseDevices(mConfig.Devices.ToArray)
        Else
            ___BRDebug.Append("Advantech DAQNavi is not available", DebugMode.Normal, DebugIndent.None)
        End If
        ___BRDebug.ExitMethod()
    End Sub

    Private Sub TerminateDAQDevices()
        ___BRDebug.EnterMethod()
        ' Termination is gated on mDaqEnabled, not on the availability check used at
        ' initialisation.
        If mDaqEnabled Then
            DaqNaviDevices.TerminateDevices()
        End If
        ___BRDebug.ExitMethod()
    End Sub


    Public Function StopServer() As Boolean
        ___BRDebug.EnterMethod()
        Try
            Dim message As String

            ' Any failure in the shutdown sequence jumps to the catch and returns False, skipping
            ' the remaining steps; the outer Finally still flushes the log.
            Try
                Console.WriteLine("Stopping server...")

                ' set active state to "not active"
                mbActive = False


                ' An Event Handle is used to wait for the ConnectionCheck thread to end
                mStoppedEvent?.WaitOne()

                message = "Terminating DAQ Devices"
                ___BRDebug.Append(message, DebugMode.Normal, DebugIndent.None)

                TerminateDAQDevices()

                message = "Closing Devices"
                ___BRDebug.Append(message, DebugMode.Normal, DebugIndent.None)
                ' Nothing entries in the device list are skipped, and a device without a Logger is
                ' closed without logging.
                For Each dev As DeviceBase In mConfig.Devices.Where(Function(d) d IsNot Nothing)
                    dev.Close()
                    dev.Logger?.Information("(Service stopped)")
                Next


                mMutex?.Dispose()

                message = "Informing clients of service termination"
                ___BRDebug.Append(message, DebugMode.Normal, DebugIndent.None)

                ' Each client is notified in its own Try so that one dead callback does not stop
                ' the others from being told.
                For Each info As ClientConnectionInfo In mClients
                    Try
                        info.Callback.ServiceTerminating()
                    Catch ex2 As Exception
                        message = "Error informing client of termination: " + ex2.Message
                        ___BRDebug.Append(message, DebugMode.Normal, DebugIndent.None)
                    End Try
                Next

                ' After this the WCF clients are forgotten, so CheckClientsAlive will not try to
                ' close their callbacks.
                mClients?.Clear()


                ' Tell all SignalR callback clients that we are going down

                Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of HardcoreManager, IHardwareCallback)()

                ' Send terminate message to all clients that currently have devices registed using RegisterDevice()
                hubContext.Clients.All.ServiceTerminating()

                ' _SrClients is guarded by _SrClientsLock, the same lock CheckClientsAlive takes
                ' when expiring HTTP clients.
                SyncLock _SrClientsLock
                    _SrClients.Clear()
                End SyncLock

                ' The HTTP listener stops only after web clients have been told.
                ShutdownHttpListener()

                message = "Closing service..."
                ___BRDebug.Append(message, DebugMode.Normal, DebugIndent.None)
                ' The WCF host closes last, after both WCF and SignalR clients have been told the
                ' service is going down.
                mServiceHost?.Close()

                ' Assigning to the function name sets the return value; the Catch sets False
                ' instead.
                StopServer = True

            Catch ex As Exception
                message = "Error stopping server: " + ex.Message + ", StackTrace: " + ex.StackTrace
                ___BRDebug.Append(message, DebugMode.Normal, DebugIndent.None)
                StopServer = False
            End Try
        Finally
            ' Runs whether or not shutdown succeeded, so any Serilog output after this point is
            ' not written to the closed sinks.
            Log.CloseAndFlush()
        End Try

        Console.WriteLine("Server stopped")
        ___BRDebug.ExitMethod()

    End Function

#End Region

#Region "Periodic maintenance"

    Private Sub CheckClientsAlive()

        ' A client expires when LastCommunicationTime plus ClientExpiryTimeoutMins is earlier than
        ' now in UTC (with 5 minutes, a last contact at 12:00 expires after 12:05). The Contains
        ' check avoids duplicating clients already marked bad by UpdateClients.
        mBadClients.AddRange(mClients.Where(Function(c) (c IsNot Nothing) AndAlso (c.LastCommunicationTime.AddMinutes(ClientExpiryTimeoutMins) < DateTime.UtcNow) AndAlso Not mBadClients.Contains(c)))
        Dim debugtext As String

        ' abort any TCP channels that appear to have died
        For Each c As ClientConnectionInfo In mBadClients
            debugtext = "Client timeout: " + c.IPEndpoint.Address.ToString
            ___BRDebug.Append(debugtext, DebugMode.Maximum, DebugIndent.None)
            Try
                debugtext = "Aborting client callback"
                ___BRDebug.Append(debugtext, DebugMode.Maximum, DebugIndent.None)

                ' abort the client callback
                Dim objGet As ICommunicationObject = CType(c.Callback, ICommunicationObject)
                ' A graceful Close is tried first, and Abort is used only if Close throws.
                If objGet IsNot Nothing Then
                    Try
                        objGet.Close()
                    Catch ex As Exception
                        Try
                            objGet.Abort()
                        Catch ex2 As Exception
                            ' whatever happens here is best ignored
                        End Try
                    End Try
                End If

                debugtext = "Client callback aborted"
                ___BRDebug.Append(debugtext, DebugMode.Maximum, DebugIndent.None)
            Catch ex As Exception
                debugtext = "Error aborting client callback: " + ex.Message
                ___BRDebug.Append(debugtext, DebugMode.Maximum, DebugIndent.None)
            End Try

            ' If there was a heartbeat line associated with this client then
            ' clear it now, to prevent the loss of the client causing the
            ' software to 'fail', e.g. causing link-down to kick in.
            If c.HeartbeatLine IsNot Nothing Then
                debugtext = "Unsetting client heartbeat line"
                ___BRDebug.Append(debugtext, DebugMode.Maximum, DebugIndent.None)

                ' The heartbeat is released with the client's handle and the device and line
                ' indexes stored for it.
                UnsetHeartbeatLine(c.ClientHandle, c.HeartbeatLine.ServerDeviceIndex, c.HeartbeatLine.DeviceLineIndex)
            End If

            ' Removing from mClients is allowed here because the loop enumerates mBadClients, not
            ' mClients.
            mClients.Remove(c)

            ' ClientTimedOut is raised for every removed client, including those that failed a
            ' send rather than timing out.
            RaiseEvent ClientTimedOut(Me, New HardwareRequestEventArgs(c.IPEndpoint, c.ClientHandle, ""))

        Next

        ' The bad list is emptied so the next check starts fresh.
        mBadClients.Clear()

        ' Also consider older style direct HTTP clients
        SyncLock _SrClientsLock
            ' ToList takes a snapshot, so removing from _SrClients inside the loop does not
            ' disturb the enumeration.
            For Each httpClient As ClientConnectionInfo In _SrClients.Where(Function(client) client.LastCommunicationTime.AddMinutes(ClientExpiryTimeoutMins) < DateTime.UtcNow).ToList
                debugtext = $"removing dead http client {httpClient.ClientHandle} '{httpClient.TheirConnectionReference}'"
                ___BRDebug.Append(debugtext, DebugMode.Normal, DebugIndent.None)
                _SrClients.Remove(httpClient)
            Next
        End SyncLock

    End Sub


#End Region

End Class
