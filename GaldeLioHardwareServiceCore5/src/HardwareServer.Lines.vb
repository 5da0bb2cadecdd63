' Handles a client's line operations for the hardware service: setting a device output line,
' subscribing and unsubscribing clients to lines, and saving the configuration as XML. Devices are
' always found by DeviceReference and lines by LineIndex in mConfig.Devices, taking the first
' match. Line changes run under mMutex, and a line that was pulsing also passes its pulse end
' along mPatchBay links to other lines. Subscription calls read the caller's address from the
' current WCF operation context, change the matching entry in mClients, keep the device's
' HasSubscribers flag in step, and raise ClientSubscribe or ClientUnsubscribe.
Imports System.Data
Imports Automation.BDaq
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Runtime
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Net
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports System.Linq
Imports Serilog
Imports System.Text
Imports System.Xml.Linq
Imports System.Environment
Imports Serilog.Events
Imports System.ComponentModel
Imports PIEHidDotNet
Imports System.Xml.Serialization

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

    ''' <summary>
    ''' Checks in order that the device exists, that it is Enabled and that it has the line, and
    ''' returns the first failure code. It then works out the new on/off level and pulse timing and
    ''' applies them only when something actually changes.
    ''' </summary>
    Private Function InternalSetHardwareLine(ServiceDeviceNumber As Integer, LineNumber As Integer, newState As HardwareLineStateEnum, Duration As TimeSpan,
                                             Optional SenderClientHandle As Integer = -1) As HardwareReturnCodeEnum
        Dim newOn As Boolean
        Dim lDevice As DeviceBase
        Dim lineToUpdate As Line

        Dim oldPulseEnd As DateTime
        Dim oldOn As Boolean
        Dim metricProperties As Dictionary(Of String, Double)
        Dim setCount As Double = Nothing
        Dim clearCount As Double = Nothing
    
        ___BRDebug.EnterMethod()
        ' Only the first device with this reference is used, so any later device with the same
        ' DeviceReference is never reached here.
        lDevice = mConfig.Devices.Where(Function(x) x.DeviceReference = ServiceDeviceNumber).FirstOrDefault
    
        If lDevice Is Nothing Then
            ___BRDebug.ExitMethod("Device does not exist or is not configured")
            Return HardwareReturnCodeEnum.DeviceNotAvailable
        Else

            If lDevice.Availability <> AvailabilityEnum.Enabled Then
                ___BRDebug.ExitMethod(HardwareReturnCodeEnum.DeviceNotAvailable.ToString)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            Else
                lineToUpdate = lDevice.Lines.Where(Function(x) x.LineIndex = LineNumber).FirstOrDefault
                If lineToUpdate Is Nothing Then
                    ___BRDebug.Append("Line is nothing")
                    ___BRDebug.ExitMethod(HardwareReturnCodeEnum.LineNotAvailable.ToString)
                    Return HardwareReturnCodeEnum.LineNotAvailable
                End If
                ___BRDebug.Append(String.Format("Device '{0}' line {1} now: {2}", lDevice.Description, lineToUpdate.LineIndex, newState.ToString))
                With lineToUpdate
                    ' The old pulse end and whether the line was pulsing are saved first, because
                    ' the next two lines clear the pulse fields that the change test and the
                    ' patch-bay step compare against.
                    oldPulseEnd = .PulseEnd
                    oldOn = (.State = HardwareLineStateEnum.Pulse)
                    ' Clearing both pulse fields means Set and Clear leave PulseEnd at its default
                    ' value, which can never be later than an earlier pulse end.
                    .PulseDuration = Nothing
                    .PulseEnd = Nothing
                    Select Case newState
                        Case HardwareLineStateEnum.Clear
                            newOn = False
                        Case HardwareLineStateEnum.Set
                            newOn = True
                        Case HardwareLineStateEnum.Pulse
                            ' A pulse is only armed when Duration is above zero. A zero or
                            ' negative Duration, like Invalid, leaves newOn False and PulseEnd at
                            ' its default, so the line is driven off while its State becomes the
                            ' requested value.
                            If Duration > Nothing Then
                                newOn = True
                                .PulseDuration = Duration
                                .PulseEnd = Now.Add(Duration)
                            End If
                        Case HardwareLineStateEnum.Invalid
                    End Select

                    ' The third test lets a pulse be extended. For example, a line pulsing until
                    ' 10:00:05 that gets a 5 s pulse at 10:00:03 gets PulseEnd 10:00:08, so it is
                    ' updated even though its level and state are the same.
                    If (newOn <> .IsOn) Or (newState <> .State) Or (.PulseEnd > oldPulseEnd) Then 'if the state has changed change it.
                        ' The hardware write and the patch-bay update run together under mMutex,
                        ' so no other holder of the mutex sees a line changed but its patched
                        ' pulse ends not yet updated. The Finally block releases it even if either
                        ' step throws.
                        mMutex.WaitOne()
                        Try
                            lDevice.ChangeLineState(lineToUpdate, newOn, newState)
                            ' Runs only when the line was pulsing before this call.
                            ' UpdatePatchedPulseEnds then does nothing unless the line's State is
                            ' still Pulse after ChangeLineState, so in practice only a pulse being
                            ' re-timed is passed on.
                            If oldOn Then
                                'now make sure we clear up any end-to-end links
                                UpdatePatchedPulseEnds(New Tuple(Of DeviceBase, Line)(lDevice, lineToUpdate))
                            End If
                        Finally
                            mMutex.ReleaseMutex()
                        End Try
                        metricProperties = New Dictionary(Of String, Double)()

                        ' setCount and clearCount start at zero on every call, so each event
                        ' reports at most one of them as 1. Any other transition sends all three
                        ' values as zero.
                        If (lineToUpdate.State = HardwareLineStateEnum.Set AndAlso lineToUpdate.PreviousState = Nothing) Then
                            setCount += 1
                        ElseIf (lineToUpdate.State = Nothing AndAlso lineToUpdate.PreviousState = HardwareLineStateEnum.Set) Then
                            clearCount += 1
                        End If

                        metricProperties.Add("setCount", setCount)
                        metricProperties.Add("clearCount", clearCount)
                        metricProperties.Add("totalCount", setCount + clearCount)

                        ' The metric is only tracked when the line actually changed, and it is
                        ' sent after the mutex has been released.
                        MetricsWatcher.TrackEvent("OutputLinesChanged", Nothing, metricProperties)

                    End If
                End With
            End If
        End If
        ' OK is also returned when the request matched the current state and nothing was written.
        ___BRDebug.ExitMethod(HardwareReturnCodeEnum.OK.ToString)
        Return HardwareReturnCodeEnum.OK
    End Function

    ''' <summary>
    ''' Copies this pulsing line's PulseEnd to every line patched to it and repeats the step from
    ''' each line whose pulse end changed. Device or line Nothing, or a line not in Pulse state,
    ''' ends that branch at once.
    ''' </summary>
    Private Sub UpdatePatchedPulseEnds(deviceAndLine As Tuple(Of DeviceBase, Line))
        Dim lDevice As DeviceBase = deviceAndLine.Item1
        Dim lLine As Line = deviceAndLine.Item2
        If lDevice Is Nothing OrElse lLine Is Nothing OrElse lLine.State <> HardwareLineStateEnum.Pulse Then
            'will just return for non-pulsed lines and for non-existent lines
            Return
        End If
        'we only get here if the line is a pulsed line that has just been set
        'get the linked lines to see if any are patched to this one
        For Each link As PatchBayLink In mPatchBay.Links
            Dim patchedLine As Line = Nothing
            Dim patchedDevice As DeviceBase = Nothing
            ' A one-way link only carries the pulse end from the Device1/Line1 side to
            ' Device2/Line2. A two-way link carries it from whichever side matches this line to
            ' the other side.
            If link.Direction = PatchBayLink.DirectionEnum.OneWay Then
                If link.Device1Reference = lDevice.DeviceReference AndAlso link.Line1Reference = lLine.LineIndex Then
                    patchedDevice = mConfig.Devices.Where(Function(x) x.DeviceReference = link.Device2Reference).FirstOrDefault
                    If patchedDevice IsNot Nothing Then
                        patchedLine = patchedDevice.Lines.Where(Function(x) x.LineIndex = link.Line2Reference).FirstOrDefault
                    End If
                End If
            ElseIf link.Direction = PatchBayLink.DirectionEnum.TwoWay Then
                If link.Device1Reference = lDevice.DeviceReference AndAlso link.Line1Reference = lLine.LineIndex Then
                    patchedDevice = mConfig.Devices.Where(Function(x) x.DeviceReference = link.Device2Reference).FirstOrDefault
                    If patchedDevice IsNot Nothing Then
                        patchedLine = patchedDevice.Lines.Where(Function(x) x.LineIndex = link.Line2Reference).FirstOrDefault
                    End If
                ElseIf link.Device2Reference = lDevice.DeviceReference AndAlso link.Line2Reference = lLine.LineIndex Then
                    patchedDevice = mConfig.Devices.Where(Function(x) x.DeviceReference = link.Device1Reference).FirstOrDefault
                    If patchedDevice IsNot Nothing Then
                        patchedLine = patchedDevice.Lines.Where(Function(x) x.LineIndex = link.Line1Reference).FirstOrDefault
                    End If
                End If
            End If
            ' ChangePulseEnd is called on the patched line whatever its state, but the repeat call
            ' only goes further if that line is itself pulsing. Following the chain stops wherever
            ' ChangePulseEnd returns False.
            If patchedLine IsNot Nothing AndAlso patchedLine.ChangePulseEnd(lLine.PulseEnd) Then
                UpdatePatchedPulseEnds(New Tuple(Of DeviceBase, Line)(patchedDevice, patchedLine))  'to push the change through the patched lines
            End If
        Next
    End Sub
    ''' <summary>
    ''' Records a subscription for a registered client handle and returns the line's current on/off
    ''' level through currentLineState. Every exception, including one from reading the WCF context,
    ''' turns into CommunicationError.
    ''' </summary>
    Private Function SubscribeInternal(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer, ByRef currentLineState As Boolean) As HardwareReturnCodeEnum
        ___BRDebug.EnterMethod()
        Try
            Dim lDevice = mConfig.Devices.Where(Function(x) x.DeviceReference = ServiceDeviceNumber).FirstOrDefault
            If lDevice Is Nothing Then
                ___BRDebug.ExitMethod(HardwareReturnCodeEnum.DeviceNotAvailable.ToString)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            ElseIf lDevice.Availability <> AvailabilityEnum.Enabled Then
                ___BRDebug.ExitMethod(HardwareReturnCodeEnum.DeviceNotAvailable.ToString)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            ' OperationContext.Current is only set inside a WCF service call, so this method
            ' depends on being reached from one. The remote address string is parsed back into an
            ' IPEndPoint so it can be compared with stored client endpoints.
            Dim propMsgProperty As System.ServiceModel.Channels.RemoteEndpointMessageProperty = System.ServiceModel.OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name)
            Dim clientIPEndpoint As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(propMsgProperty.Address), propMsgProperty.Port)
            ___BRDebug.Append("Subscribe request from " & clientIPEndpoint.Address.ToString)
            ' The duplicate check goes by caller endpoint, not by handle. Any client entry at the
            ' same endpoint that already has this line makes the call return AlreadySubscribed.
            For Each cl As ClientConnectionInfo In mClients
                If CompareTo(clientIPEndpoint, cl.IPEndpoint) Then
                    If cl.SubscribesToLine(ServiceDeviceNumber, LineNumber) Then
                        ___BRDebug.ExitMethod("Client already subscribed")
                        Return HardwareReturnCodeEnum.AlreadySubscribed
                    End If
                End If
            Next

            Dim clientFound As Boolean = False
            Dim myClient As ClientConnectionInfo = Nothing
            ' The subscription is added to the first entry with this handle and refreshes its UTC
            ' LastCommunicationTime. If no entry matches, the result is NotRegistered and nothing
            ' is changed.
            For Each cl As ClientConnectionInfo In mClients
                If cl.ClientHandle = ClientHandle Then
                    ___BRDebug.Append("Subscribing client to device " & ServiceDeviceNumber & " line " & LineNumber)
                    cl.LastCommunicationTime = Date.UtcNow
                    cl.AddSubscription(ServiceDeviceNumber, LineNumber)
                    myClient = cl
                    clientFound = True
                    Exit For
                End If
            Next
            If Not clientFound Then
                ___BRDebug.Append("Client handle not found")
                Return HardwareReturnCodeEnum.NotRegistered
            End If
            ' The flag is set whether or not LineNumber exists on the device, since the
            ' subscription has already been stored above.
            lDevice.HasSubscribers = True 'it will as we have a subscription
            Dim currentLine As Line
            Dim currentDevice As DeviceBase
            ' If the line does not exist, currentLineState keeps whatever value the caller passed
            ' in and no log entry is written, yet the call still returns OK and raises the event.
            currentDevice = mConfig.Devices.Where(Function(x) x.DeviceReference = ServiceDeviceNumber).FirstOrDefault
            If currentDevice IsNot Nothing Then
                currentLine = currentDevice.Lines.Where(Function(x) x.LineIndex = LineNumber).FirstOrDefault
                If currentLine IsNot Nothing Then
                    currentLineState = currentLine.IsOn
                    AddClientLogEntry(myClient, String.Format("Subscribed to Line {0} on device {1}", currentLine.Description, currentDevice.Description), HardwareServerLogEntry.StatusEnum.OK)
                End If
            End If
            'we now need to raise an event so the parent device hosts can do something if they need to do something to start the data logging
            RaiseEvent ClientSubscribe(Me, New HardwareRequestEventArgs(New System.Net.IPEndPoint(System.Net.IPAddress.Parse(propMsgProperty.Address), propMsgProperty.Port), ServiceDeviceNumber, LineNumber, ClientHandle))
            ' The event argument gets its own IPEndPoint built from the same context address and
            ' port as the one used for the duplicate check.
            SubscribeInternal = HardwareReturnCodeEnum.OK
        Catch ex As Exception
            ' Errors are only logged through ___BRDebug. A subscription added before the failure
            ' stays in place.
            SubscribeInternal = HardwareReturnCodeEnum.CommunicationError
            ___BRDebug.Append("Error in subscribe: " & ex.Message)
        End Try
        ___BRDebug.ExitMethod()
    End Function
    ''' <summary>
    ''' Same as SubscribeWithStateReturn, but the line level is read into a local variable and
    ''' thrown away.
    ''' </summary>
    Public Function Subscribe(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.Subscribe
        Dim state As Boolean
        Return SubscribeInternal(ClientHandle, ServiceDeviceNumber, LineNumber, state)
    End Function

    ''' <summary>
    ''' currentLineState is only written when both the device and the line are found, so callers
    ''' should not rely on it for other return codes.
    ''' </summary>
    Public Function SubscribeWithStateReturn(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer, ByRef currentLineState As Boolean) As HardwareReturnCodeEnum Implements IHardwareServer.SubscribeWithStateReturn
        Return SubscribeInternal(ClientHandle, ServiceDeviceNumber, LineNumber, currentLineState)
    End Function

    ''' <summary>
    ''' Unlike Subscribe, the client handle is checked before the device. An unknown handle on a
    ''' disabled device gets NotRegistered here but DeviceNotAvailable from Subscribe.
    ''' </summary>
    Public Function Unsubscribe(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.Unsubscribe
        ___BRDebug.EnterMethod()
        Try
            Dim foundClient As Boolean = False
            For Each cl As ClientConnectionInfo In mClients
                If cl.ClientHandle = ClientHandle Then
                    foundClient = True
                    Exit For
                End If
            Next
            If Not foundClient Then
                ___BRDebug.ExitMethod(HardwareReturnCodeEnum.NotRegistered.ToString)
                Return HardwareReturnCodeEnum.NotRegistered
            End If

            Dim lDevice As DeviceBase
            lDevice = mConfig.Devices.Where(Function(x) x.DeviceReference = ServiceDeviceNumber).FirstOrDefault
            If lDevice Is Nothing Then
                ___BRDebug.ExitMethod(HardwareReturnCodeEnum.DeviceNotAvailable.ToString)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            ElseIf lDevice.Availability <> AvailabilityEnum.Enabled Then
                ___BRDebug.ExitMethod(HardwareReturnCodeEnum.DeviceNotAvailable.ToString)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            Dim myClient As ClientConnectionInfo = Nothing
            Dim subFound As Boolean = False
            For Each cl As ClientConnectionInfo In mClients
                ' Only the first entry that has both this handle and this line is changed, and
                ' finding none returns NotSubscribed.
                If cl.ClientHandle = ClientHandle AndAlso cl.SubscribesToLine(ServiceDeviceNumber, LineNumber) Then
                    cl.RemoveSubscription(ServiceDeviceNumber, LineNumber)
                    cl.LastCommunicationTime = Date.UtcNow
                    myClient = cl
                    subFound = True
                    Exit For
                End If
            Next

            If Not subFound Then
                ___BRDebug.ExitMethod("Client not subscribed")
                Return HardwareReturnCodeEnum.NotSubscribed
            End If

            ' HasSubscribers is cleared only when no client in mClients still subscribes to any
            ' line on this device. Removing one of two subscriptions on the same device leaves it
            ' True.
            Dim newCl = (From t In mClients Where t.SubscribesToDevice(ServiceDeviceNumber)).FirstOrDefault

            If newCl Is Nothing AndAlso lDevice IsNot Nothing Then
                lDevice.HasSubscribers = False
            End If

            ' The caller's address is read only after the subscription has been removed, so a
            ' failure here returns CommunicationError with the removal already done.
            Dim propMsgProperty As System.ServiceModel.Channels.RemoteEndpointMessageProperty = System.ServiceModel.OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name)
            ___BRDebug.ExitMethod("Unsubscribe request from " & propMsgProperty.Address)

            Dim currentLine As Line
            If lDevice IsNot Nothing Then
                currentLine = lDevice.Lines.Where(Function(x) x.LineIndex = LineNumber).FirstOrDefault
                If currentLine IsNot Nothing Then
                    AddClientLogEntry(myClient, String.Format("Unsubscribed from Line {0} on device {1}", currentLine.Description, lDevice.Description), HardwareServerLogEntry.StatusEnum.OK)
                End If
            End If
            'we now need to raise an event so the parent device hosts can do something if they need to do something to start the data logging
            RaiseEvent ClientUnsubscribe(Me, New HardwareRequestEventArgs(New System.Net.IPEndPoint(System.Net.IPAddress.Parse(propMsgProperty.Address), propMsgProperty.Port), ServiceDeviceNumber, LineNumber, ClientHandle))
            Unsubscribe = HardwareReturnCodeEnum.OK
        Catch ex As Exception
            ___BRDebug.Append("Error unsubscribing: " & ex.Message)
            Unsubscribe = HardwareReturnCodeEnum.CommunicationError
        End Try
        ___BRDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' Saves the device list, port, latency and patch bay to the XML file at Path, returns True
    ''' only when the file write succeeds, and copies any existing file to a backup first.
    ''' </summary>
    Private Function WriteConfiguration(profileName As String, ByRef config As HardwareConfiguration, ByRef Path As String) As Boolean
        ___BRDebug.EnterMethod()


        If config Is Nothing Then
            ___BRDebug.ExitMethod("Config is nothing")
            Return False
        End If

        Try
            ' The parent folder is created first, and a failure there stops the save before any
            ' backup or write is tried.
            System.IO.Directory.CreateDirectory(My.Computer.FileSystem.GetParentPath(Path))
        Catch ex As Exception
            ___BRDebug.ExitMethod("Create directory failed : " & ex.Message)
            Return False
        End Try

        Dim XMLConfiguration As XElement

        ' tcpPort and latency come from the server's own fields, not from config. Enum values are
        ' written as numbers, descriptions as CDATA so any markup characters are kept, and Nothing
        ' devices or lines are skipped.
        XMLConfiguration = <galdeLio.HardwareService5>
                               <tcpPort><%= mTCPPort.ToString %></tcpPort>
                               <latency><%= mLatency.ToString %></latency>
                               <devices>
                                   <%= From dev In config.Devices
                                       Where dev IsNot Nothing
                                       Select <device>
                                                  <deviceType><%= CInt(dev.Type) %></deviceType>
                                                  <deviceHandle><%= dev.DeviceHandle %></deviceHandle>
                                                  <deviceReference><%= dev.DeviceReference %></deviceReference>
                                                  <description><%= New XCData(dev.Description) %></description>
                                                  <availability><%= CInt(dev.Availability) %></availability>
                                                  <%= dev.GetAdditionalParametersXml() %>
                                                  <hardwareLines>
                                                      <%= From line In dev.Lines
                                                          Where line IsNot Nothing
                                                          Select <hardwareLine>
                                                                     <lineIndex><%= line.LineIndex %></lineIndex>
                                                                     <lineType><%= Int(line.LineType) %></lineType>
                                                                     <colour><%= line.Color %></colour>
                                                                     <activeLow><%= Int(line.ActiveLow) %></activeLow>
                                                                     <description><%= New XCData(line.Description) %></description>
                                                                 </hardwareLine>
                                                      %>
                                                  </hardwareLines>
                                              </device>
                                   %>
                               </devices>
                           </galdeLio.HardwareService5>
        ' The patch bay is added after the devices, as the last child of the root element.
        XMLConfiguration.Add(mPatchBay.ToXElement)

        ' XElement.ToString leaves out the XML declaration, so the header is written in front of
        ' the element text by hand.
        Dim XMLDocumentHeader As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
        Try
            ' For a file named hardware.xml the old contents go to hardware.xml.previous,
            ' replacing any earlier backup. A failed backup is only logged, and the new file is
            ' still written.
            If My.Computer.FileSystem.FileExists(Path) Then
                Dim bakPath As String = Path & ".previous"
                If My.Computer.FileSystem.FileExists(bakPath) Then
                    My.Computer.FileSystem.DeleteFile(bakPath)
                End If
                My.Computer.FileSystem.CopyFile(Path, bakPath)
            End If
        Catch ex As Exception
            ___BRDebug.Append("Error creating backup of last config : " & ex.Message)
        End Try

        Try
            ___BRDebug.Append("Writing config to " & Path)
            ' Writing with Encoding.UTF8 through File.WriteAllText puts a UTF-8 byte order mark at
            ' the start of the file, ahead of the declaration.
            System.IO.File.WriteAllText(Path, XMLDocumentHeader & Environment.NewLine & XMLConfiguration.ToString, Encoding.UTF8)
            WriteConfiguration = True
        Catch ex As Exception
            ___BRDebug.Append("Write configuration failed : " & ex.Message)
            WriteConfiguration = False
        End Try

        ___BRDebug.ExitMethod()
    End Function


End Class
