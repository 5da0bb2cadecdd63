Option Strict On

Imports System.Drawing
Imports System.IO.Ports
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.Threading
Imports System.Xml.Serialization
Imports GaldeLio.Common5
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer
    Implements IDisposable

#Region "Service Implementation of Hardware Server Interface"
    ''' <summary>
    ''' Utility method to allow clients to check the server is alive at the network level.
    ''' </summary>
    ''' <param name="ClientHandle">Handle aleady registered with server</param>
    ''' <returns>#HardwareReturnCodeEnum</returns>
    ''' <remarks>OK or Client Handle is not registered</remarks>
    Public Function Ping(ClientHandle As UInteger) As HardwareReturnCodeEnum Implements IHardwareServer.Ping
        Try
            Dim Result As HardwareReturnCodeEnum

            'Update client communication time
            Dim clientFound As Boolean = False
            ' The handle is looked up in mClients first and in _SrClients only if not found there.
            ' OK is returned either way, so an unknown handle still gets OK.
            For Each item In (From c In mClients Where c.ClientHandle = ClientHandle)
                item.LastCommunicationTime = DateTime.UtcNow
                clientFound = True
                Exit For
            Next
            If Not clientFound Then
                SyncLock _SrClientsLock
                    For Each item In (From c In _SrClients Where c.ClientHandle = ClientHandle)
                        item.LastCommunicationTime = DateTime.UtcNow
                        Exit For
                    Next
                End SyncLock
            End If

            Result = HardwareReturnCodeEnum.OK

            Return Result

        Catch Ex As Exception
            ___BRDebug.Append("Error in incoming Ping request: " & Ex.Message)
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    ''' <summary>
    ''' Provide the enabled devices of the current configuration
    ''' for clients to display.
    ''' </summary>
    ''' <returns>Client configuration describing devices and lines.</returns>
    ''' <history>17-Jan-2022    Ported to HS5</history>
    Public Function GetAvailableHardware() As HardwareConfiguration Implements IHardwareServer.GetAvailableHardware

        Dim Result As New HardwareConfiguration
        ' Null entries and devices that are not Enabled are left out.
        Result.Devices.AddRange((From d As DeviceBase In mConfig.Devices _
                                 Where d IsNot Nothing AndAlso d.Availability = AvailabilityEnum.Enabled))
        Return Result

    End Function

    ''' <summary>
    ''' Enumerate all supported devices attached to the server PC.
    ''' </summary>
    ''' <returns>Client configuration describing devices and lines.</returns>
    ''' <history>17-Jan-2022    Ported to HS5</history>
    Public Function GetAllHardware() As HardwareConfiguration

        ___BRDebug.EnterMethod()

        Dim Result As New HardwareConfiguration

        Dim Devices As List(Of DeviceBase) = Result.Devices

        ' Order of the result is DAQ, joystick, BMCM USB-PIO, then X-keys. Serial and KMTronic
        ' devices are not enumerated here.
        Devices.AddRange(GetAvailableDaqDevices())
        Devices.AddRange(GetAvailableJoystickDevices())
        Devices.AddRange(GetAvailableBmcUsbDevices())
        Devices.AddRange(GetAvailableXKeysDevices())

        ___BRDebug.ExitMethod()

        Return Result

    End Function

    ''' <summary>
    ''' Enumerate Daq devices attached to server PC
    ''' </summary>
    ''' <returns>List of available Daq devices</returns>
    ''' <remarks></remarks>
    ''' <history>17-Jan-2022    Ported to HS5</history>
    Public Function GetAvailableDaqDevices() As List(Of DeviceBase)
        Dim Result As New List(Of DeviceBase)
        ' When DAQ support is off this returns an empty list, not Nothing, so callers can AddRange
        ' it directly.
        If mDaqEnabled Then
            Dim naviDevices As New DaqNaviDevices
            Result = naviDevices.QueryDevices
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Enumerate Joystick devices attached to server PC
    ''' </summary>
    ''' <returns>List of available joystick devices</returns>
    ''' <remarks></remarks>
    ''' <history>17-Jan-2022    Ported to HS5</history>
    Public Function GetAvailableJoystickDevices() As List(Of DeviceBase)
        Dim Result As New List(Of DeviceBase)

        Dim ref As Integer

        Dim s As String
        ' One Try covers the whole loop. An exception stops enumeration and returns the
        ' controllers found so far.
        Try
            s = "Enumerating joysticks/controllers..."
            ___BRDebug.Append(s)

            ' Joystick device references start at 100 and go up by one per detected controller.
            ' They stay consecutive even when winmm indices are skipped, while DeviceHandle keeps
            ' the winmm index.
            ref = DeviceBase.DeviceBaseIndexJoystick

            Dim NumDevs As Integer = CInt(modJoystick.NativeMethods.joyGetNumDevs())
            Dim JoyCaps As New JOYCAPSW
            Dim JoyCapsSize As Integer = Marshal.SizeOf(JoyCaps)

            For loop1 As Integer = 0 To NumDevs - 1

                ' JoyCaps is cleared for every index, so a failed call leaves no earlier caps. A
                ' controller counts as present only when wCaps is non-zero.
                JoyCaps = New JOYCAPSW
                modJoystick.NativeMethods.joyGetDevCapsW(loop1, JoyCaps, CUInt(JoyCapsSize))

                If JoyCaps.wCaps > 0 Then
                    Dim newJoy As New JoystickDevice With
                        {
                            .Description = JoyCaps.szPname,
                            .DeviceHandle = CInt(loop1),
                            .DeviceReference = CInt(ref),
                            .Availability = AvailabilityEnum.Disabled
                        }

                    s = "Found controller " & newJoy.Description
                    ___BRDebug.Append(s)

                    newJoy.InputLineCount = CInt(JoyCaps.wNumButtons)

                    ' Every controller gets four extra input lines, whatever its capabilities.
                    newJoy.ExtraInputLineCount += 2
                    newJoy.ExtraInputLineCount += 2
                    ' The wCaps bits tested follow the Windows JOYCAPS flags: 16 POV, 2 R, 4 U and
                    ' 8 V axis. The Z bit (1) adds nothing. Example: 10 buttons with POV and R
                    ' gives 10 + 4 + 4 + 2 = 20 lines.
                    If (JoyCaps.wCaps And 16UL) <> 0 Then
                        newJoy.ExtraInputLineCount += 4
                    End If
                    If (JoyCaps.wCaps And 2UL) <> 0 Then
                        newJoy.ExtraInputLineCount += 2
                    End If
                    If (JoyCaps.wCaps And 4UL) <> 0 Then
                        newJoy.ExtraInputLineCount += 2
                    End If
                    If (JoyCaps.wCaps And 8UL) <> 0 Then
                        newJoy.ExtraInputLineCount += 2
                    End If

                    ' Line indices are 1-based and run over buttons first, then the extra lines,
                    ' all as inputs.
                    For loop2 As Integer = 1 To newJoy.InputLineCount + newJoy.ExtraInputLineCount
                        Dim newLine As New Line With
                            {
                                .LineType = HardwareLineTypeEnum.Input,
                                .LineIndex = loop2,
                                .Description = "Input Line " & loop2,
                                .Color = Color.Green.ToArgb
                            }
                        newJoy.Lines.Add(newLine)
                    Next

                    Result.Add(newJoy)
                    ref += 1
                End If

            Next
        Catch Ex As Exception
            s = "Error enumerating joystick controllers: " & Ex.Message
            ___BRDebug.Append(s)
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Enumerate legacy Modbus devices attached to server PC
    ''' </summary>
    ''' <returns>List of available Modbus devices</returns>
    ''' <remarks>Not currently supported</remarks>
    ''' <history>17-Jan-2022    Ported to HS5</history>
    Public Function GetAvailableSerialDevices() As List(Of DeviceBase)
        Dim Result As New List(Of DeviceBase)
        Dim Ports() As String

        Ports = SerialPort.GetPortNames()

        For Each p As String In Ports
            Dim newSerial As New RS232Device With
                {
                    .DeviceReference = CInt(DeviceBase.DeviceBaseIndexRS232 + Val(Replace(p.ToUpper, "COM", ""))),
                    .PortName = p,
                    .Availability = AvailabilityEnum.Disabled
                }
            Result.Add(newSerial)
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Enumerate legacy KMTronic devices attached to server PC
    ''' </summary>
    ''' <returns>List of available KMTronic devices</returns>
    ''' <remarks></remarks>
    ''' <history>17-Jan-2022    Ported to HS5</history>
    Public Function GetAvailableKMTronicDevices() As List(Of DeviceBase)
        Dim Result As New List(Of DeviceBase)
        Dim Ports() As String

        Ports = SerialPort.GetPortNames()

        For Each p As String In Ports
            Dim newKMTronic As New KMTronicDevice With
                {
                    .DeviceReference = CInt(DeviceBase.DeviceBaseIndexKMTronic + Val(Replace(p.ToUpper, "COM", ""))),
                    .PortName = p,
                    .Availability = AvailabilityEnum.Disabled
                }
            Result.Add(newKMTronic)
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Enumerate BMCM USPIO devices
    ''' </summary>
    ''' <returns>List of available BMCM devices</returns>
    ''' <remarks></remarks>
    ''' <history>17-Jan-2022    Ported to HS5</history>
    Public Function GetAvailableBmcUsbDevices() As List(Of DeviceBase)
        ___BRDebug.EnterMethod()

        ' Once mBMCMUSBPIODevices is set, hardware is not probed again.
        If mBMCMUSBPIODevices IsNot Nothing Then
            ___BRDebug.ExitMethod()
            Return mBMCMUSBPIODevices 'already discovered
        End If

        Dim rv As New List(Of DeviceBase)

        ' Indices 0 to 9 are probed by opening and closing each one. A handle above -1 means a
        ' device answered. Reference is 600 plus the index, so index 2 gives 602.
        For i = 0 To 9 'max possible 10 devices
            Try
                Dim hnd = LIBAD4.LIBAD.ad_open($"USB-PIO:{i}")
                If hnd > -1 Then
                    LIBAD4.LIBAD.ad_close(hnd)
                    Dim newD = New BmcmUsbPioDevice
                    newD.Description = "USB-PIO Device " & i
                    newD.DeviceIdOrSerial = CStr(i)
                    newD.DeviceReference = DeviceBase.DeviceBaseIndexBmcmUsbPio + i
                    newD.Availability = AvailabilityEnum.Disabled
                    rv.Add(newD)
                End If
            Catch ex As Exception
                Dim s As String = ex.Message
                ___BRDebug.Append(s)
            End Try
        Next

        ___BRDebug.ExitMethod()

        Return rv

    End Function

    ''' <summary>
    ''' Find all currently connected/available XKeys devices.
    ''' </summary>
    ''' <returns>List of available devices</returns>
    ''' <remarks>Devices are self-identifying, so their serial or USB position
    ''' is not important.</remarks>
    ''' <history>30-Jun-2023    Initial code</history>
    Public Function GetAvailableXKeysDevices() As List(Of DeviceBase)
        ___BRDebug.EnterMethod()

        Dim Result As New List(Of DeviceBase)

        ' Enumeration refreshes XKeysApi.Devices, which is then copied into a new list.
        XKeysApi.EnumerateDevices()
        Result.AddRange(XKeysApi.Devices)

        ___BRDebug.ExitMethod()

        Return Result
    End Function

    ''' <summary>
    ''' Replace the current hardware configuration with a new one, updating and
    ''' closing existing devices and lines as necessary.
    ''' </summary>
    ''' <param name="newConfig">New configuration.</param>
    ''' <returns>OK or Error</returns>
    ''' <remarks>DAQ and Joystick support will be turned off if loaded at server startup
    ''' time. Similarly, turning on support for a technology that was unsupported at server
    ''' startup time will irrecoverably fail.</remarks>
    ''' <history>17-Jan-2022    Ported to HS5</history>
    Public Function SetHardwareConfig(newConfig As HardwareConfiguration) As HardwareReturnCodeEnum Implements IHardwareServer.SetHardwareConfig
        ___BRDebug.EnterMethod()

        'Check is not nothing.
        If newConfig Is Nothing Then
            Return HardwareReturnCodeEnum.OK
        End If

        'Check the caller is on this machine
        If OperationContext.Current IsNot Nothing Then
            Dim clientEndpoint As RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
            Dim clientAddress As IPAddress = Nothing
            If Not IPAddress.TryParse(clientEndpoint.Address, clientAddress) Then

                ___BRDebug.ExitMethod($"Could not parse client address of '{clientEndpoint.Address}'")
                Return HardwareReturnCodeEnum.InternalError

            End If
            Dim ClientIPEndPoint As New IPEndPoint(clientAddress, clientEndpoint.Port)
            ' Local addresses are the loopback ones and those DNS returns for this machine's name.
            ' The caller's address must be loopback or match one of them as text, ignoring case,
            ' for the change to go ahead.
            Dim hostEntry As IPHostEntry = Dns.GetHostEntry(My.Computer.Name)
            Dim LocalClient As Boolean = IPAddress.IsLoopback(ClientIPEndPoint.Address)
            For Each item In hostEntry.AddressList
                If item.ToString.ToLower = ClientIPEndPoint.Address.ToString.ToLower Then
                    LocalClient = True
                    Exit For
                End If
            Next
            If Not LocalClient Then
                ___BRDebug.ExitMethod("Client address is not local, exiting")
                Return HardwareReturnCodeEnum.PermissionDenied
            End If
        End If

        'Save the new configuration
        Dim ConfigFile As String = ___BRGeneral.GetLocalFilesDirectory(mProfileName) & "\Hardware Service v5\"
        Try
            IO.Directory.CreateDirectory(ConfigFile)
        Catch ex As Exception
            ___BRDebug.ExitMethod("Create directory failed : " & ex.Message)
            Return HardwareReturnCodeEnum.FAIL_GENERAL
        End Try
        ConfigFile &= "HardwareService5.xml"
        WriteConfiguration(mProfileName, newConfig, ConfigFile)

        ' This only logs one message per client. The actual notification is the hub broadcast
        ' below.
        For i As Integer = mClients.Count - 1 To 0 Step -1
            ___BRDebug.Append("Telling " & mClients(i).IPEndpoint.Address.ToString & " H/W has changed.")
        Next

        ' SignalR clients get the new configuration before the old devices are closed and the new
        ' ones opened. A client acting on it at once may find devices not yet open.
        GlobalHost.ConnectionManager.GetHubContext(Of HardcoreManager, IHardwareCallback).Clients.All.HardwareConfigurationChanged(newConfig)

        ' Everything from closing the old devices to opening the new ones runs while holding
        ' mMutex. This includes the DAQ terminate and initialise.
        mMutex.WaitOne()
        Try
            'Stop all existing threads and close devices and lines
            For Each d As DeviceBase In mConfig.Devices
                ' A device that fails to close is logged and skipped, so the remaining devices are
                ' still closed.
                Try
                    d.Logger?.Information("Closing device as HW Configuration changed")
                    d.Close()
                Catch ex As Exception
                    ___BRDebug.Append($"Error closing device {d?.Description} : {ex.Message}")
                End Try
            Next

            ' Runs after the per-device closes and before the swap, so it acts on the old
            ' configuration.
            TerminateDAQDevices()

            'Change configuration
            mConfig = newConfig

            ' Must come after the assignment so DAQ initialisation reads the new configuration.
            InitialiseDAQDevices()

            'Add a log entry
            AddServerLogEntry(Nothing, "Configuration updated", HardwareServerLogEntry.StatusEnum.OK)

            For Each d As DeviceBase In (From d1 As DeviceBase In mConfig.Devices
                                         Where d1 IsNot Nothing AndAlso
                                         d1.Availability = AvailabilityEnum.Enabled)
                ' ServerInfo and, for virtual network devices, the shared mutex must be set before
                ' Open, which may use them.
                d.ServerInfo = mServerInfo
                If d.Type = HardwareDeviceTypeEnum.VirtualNetwork Then
                    DirectCast(d, VirtualNetworkDevice).Mutex = mMutex
                End If
                Try
                    d.Open(_logDir)
                    d.Logger?.Information("Re-opened device as HW Configuration changed")
                Catch ex As Exception
                    ___BRDebug.Append($"Error opening device {d.Description} : {ex.Message}")
                End Try
                ' Cleared even when Open failed, so a device that could not open is not reported as
                ' modified.
                d.Modified = False

            Next

        Finally
            mMutex.ReleaseMutex()
        End Try

        ___BRDebug.ExitMethod()

        Return HardwareReturnCodeEnum.OK

    End Function

    ''' <summary>
    ''' Register interest in output lines for heartbeat purposes.
    ''' </summary>
    ''' <param name="ClientHandle">Client handle.</param>
    ''' <param name="DeviceIndex">Device index.</param>
    ''' <param name="LineIndex">Line index.</param>
    ''' <returns>#HardwareReturnCodeEnum.OK or Client not registered/device/line not available.</returns>
    ''' <remarks>Server will flash any registered lines when it performs a heartbeat test.</remarks>
    ''' <history>17-Jan-2022    Ported to HS5</history>
    Public Function RegisterHeartbeatLine(ClientHandle As UInt32, DeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.RegisterHeartbeatLine

        ___BRDebug.EnterMethod()

        Dim Result As HardwareReturnCodeEnum

        Try

            'Check for valid client 
            Dim Registered As Boolean = False
            Dim clientInfo As ClientConnectionInfo = Nothing
            ' mClients is searched for the handle only. Clients held in _SrClients are not
            ' accepted here.
            For Each client In mClients
                If client.ClientHandle = ClientHandle Then
                    Registered = True
                    client.LastCommunicationTime = DateTime.UtcNow
                    clientInfo = client
                    Exit For
                End If
            Next
            If Not Registered Then

                Dim s As String = "Client handle " & ClientHandle & " is not registered"
                ___BRDebug.ExitMethod(s)
                Return HardwareReturnCodeEnum.NotRegistered

            End If

            'Get a reference to the device and check it is available
            Dim Device As DeviceBase = (From d As DeviceBase In mConfig.Devices
                                        Where d IsNot Nothing AndAlso d.DeviceReference = DeviceIndex).FirstOrDefault
            If Device Is Nothing Then
                Dim s As String = "Device " & DeviceIndex & " is not available"
                ___BRDebug.ExitMethod(s)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            ElseIf Device.Availability <> AvailabilityEnum.Enabled Then
                Dim s As String = HardwareReturnCodeEnum.DeviceNotAvailable.ToString
                ___BRDebug.ExitMethod(s)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            'Get a reference to the line and check it is an output line
            Dim Line As Line = (From l As Line In Device.Lines
                                 Where l.LineIndex = LineIndex).FirstOrDefault
            If Line Is Nothing Then
                Dim s As String = "Line " & LineIndex & " is not available"
                ___BRDebug.ExitMethod(s)
                Return HardwareReturnCodeEnum.LineNotAvailable
            ElseIf Line.LineType <> HardwareLineTypeEnum.Output Then
                Dim s As String = "Line " & LineIndex & " is not an output line"
                ___BRDebug.ExitMethod(s)
                Return HardwareReturnCodeEnum.NotAnOutputLine
            End If

            ' Add to client subscription list if not already present
            If clientInfo.HeartbeatLine Is Nothing Then
                clientInfo.HeartbeatLine = New ClientLineSubscription
                With clientInfo.HeartbeatLine
                    .ServerDeviceIndex = DeviceIndex
                    .DeviceLineIndex = LineIndex
                End With
            ElseIf clientInfo.HeartbeatLine.ServerDeviceIndex <> DeviceIndex OrElse clientInfo.HeartbeatLine.DeviceLineIndex <> LineIndex Then
                ' One heartbeat line is recorded per client; another one would flash with nothing
                ' to unregister it.
                ___BRDebug.ExitMethod(HardwareReturnCodeEnum.AlreadyRegistered.ToString)
                Return HardwareReturnCodeEnum.AlreadyRegistered
            End If

            'Make line state Flash
            Line.State = HardwareLineStateEnum.Flash

            'Add a log entry
            If Line IsNot Nothing Then
                AddClientLogEntry(clientInfo, String.Format("Registered Heartbeat Line {0} on device {1}", Line.Description, Device.Description), HardwareServerLogEntry.StatusEnum.OK)
            End If

            Result = HardwareReturnCodeEnum.OK

        Catch Ex As Exception
            Result = HardwareReturnCodeEnum.CommunicationError
            Dim s As String
            s = "Error registering heartbeat line: " & Ex.Message
            ___BRDebug.Append(s)
        End Try

        ___BRDebug.ExitMethod()

        Return Result

    End Function

    ''' <summary>
    ''' Unregister interest in output lines for heartbeat purposes.
    ''' </summary>
    ''' <param name="ClientHandle">Client handle.</param>
    ''' <param name="DeviceIndex">Device index.</param>
    ''' <param name="LineIndex">Line index.</param>
    ''' <returns>#HardwareReturnCodeEnum.OK or Client not registered/device/line not available.</returns>
    ''' <remarks> This method should be called an equal number of times to <see cref="RegisterHeartbeatLine">RegisterHeartbeatLine</see>
    ''' to unregister the line for heartbeat purposes. Once unset, the line state is cleared on all clients as the
    ''' contribution of this client to the flashing state has been removed.</remarks>
    ''' <history>17-Jan-2022    Ported to HS5</history>
    Public Function UnregisterHeartbeatLine(ClientHandle As UInt32, DeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.UnregisterHeartbeatLine

        Dim Result As HardwareReturnCodeEnum

        ___BRDebug.EnterMethod("Client handle " & ClientHandle)

        Dim Registered As Boolean = False

        Try

            'Get a reference to the device and check it is available
            Dim device As DeviceBase = (From d As DeviceBase In mConfig.Devices
                                        Where d IsNot Nothing AndAlso d.DeviceReference = DeviceIndex).FirstOrDefault
            If device Is Nothing Then
                Dim s As String = "Device " & DeviceIndex & " is not available"
                ___BRDebug.ExitMethod(s)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            ElseIf device.Availability <> AvailabilityEnum.Enabled Then
                Dim s As String = HardwareReturnCodeEnum.DeviceNotAvailable.ToString
                ___BRDebug.ExitMethod(s)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            'Check for valid client 
            Dim clientInfo As ClientConnectionInfo = Nothing
            For Each client In mClients
                If client.ClientHandle = ClientHandle Then
                    Registered = True
                    client.LastCommunicationTime = DateTime.UtcNow
                    clientInfo = client
                    Exit For
                End If
            Next
            If Not Registered Then
                Dim s As String = "Client handle not registered"
                ___BRDebug.ExitMethod(s)
                Return HardwareReturnCodeEnum.NotRegistered
            End If

            ' A client with no heartbeat line recorded still falls through to UnsetHeartbeatLine.
            ' The line is then cleared if no other client holds it. Only a mismatch with a
            ' recorded line is rejected.
            If clientInfo.HeartbeatLine IsNot Nothing Then
                If clientInfo.HeartbeatLine.ServerDeviceIndex = DeviceIndex AndAlso _
                    clientInfo.HeartbeatLine.DeviceLineIndex = LineIndex Then
                    clientInfo.HeartbeatLine = Nothing
                Else
                    Dim s As String = "Heartbeat line not registered"
                    ___BRDebug.ExitMethod(s)
                    Return HardwareReturnCodeEnum.HeartbeatLineNotRegistered
                End If
            End If

            ' The caller's own subscription was removed above. UnsetHeartbeatLine also excludes
            ' the caller's handle when checking for other subscribers.
            Result = UnsetHeartbeatLine(ClientHandle, DeviceIndex, LineIndex)

            If Result = HardwareReturnCodeEnum.OK Then
                Dim Line As Line = (From l As Line In device.Lines
                                    Where l.LineIndex = LineIndex).FirstOrDefault
                If Line IsNot Nothing Then
                    AddClientLogEntry(clientInfo, String.Format("Unregistered Heartbeat Line {0} on device {1}", Line.Description, device.Description), HardwareServerLogEntry.StatusEnum.OK)
                End If
            End If

        Catch Ex As Exception
            Result = HardwareReturnCodeEnum.CommunicationError
            Dim s As String = "Error unregistering heartbeat line: " & Ex.Message
            ___BRDebug.Append(s)
        End Try
        ___BRDebug.ExitMethod()

        Return Result

    End Function

    ''' <summary>
    ''' Internal method to clear the specified heartbeat line for all clients.
    ''' </summary>
    ''' <param name="ClientHandle">Client handle.</param>
    ''' <param name="ServiceDeviceIndex">Server device index.</param>
    ''' <param name="LineIndex">Line index.</param>
    ''' <returns>#HardwareReturnCodeEnum.OK or #HardwareReturnCodeEnum.CommunicationError</returns>
    ''' <remarks>The line is only cleared when no other client has it registered as its heartbeat line.</remarks>
    ''' <history>17-Jan-2022    Ported to HS5</history>
    Private Function UnsetHeartbeatLine(ClientHandle As UInt32, ServiceDeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum
        ___BRDebug.EnterMethod()

        Dim Result As HardwareReturnCodeEnum

        Try
            'Find if this is the last client subscribed to the specific line and clear the whole lot
            Dim RegisteredClient = (From c As ClientConnectionInfo In mClients
                               Where c.HeartbeatLine IsNot Nothing AndAlso
                               c.HeartbeatLine.DeviceLineIndex = LineIndex AndAlso
                               c.HeartbeatLine.ServerDeviceIndex = ServiceDeviceIndex AndAlso
                               c.ClientHandle <> ClientHandle).FirstOrDefault

            If RegisteredClient Is Nothing Then

                Dim CurrentDevice As DeviceBase = (From d As DeviceBase In mConfig.Devices
                                                   Where d IsNot Nothing AndAlso d.DeviceReference = ServiceDeviceIndex).FirstOrDefault
                If CurrentDevice IsNot Nothing Then

                    'Get a reference to the specific device line
                    'Make sure line is still an output line
                    Dim CurrentLine = (From l As Line In CurrentDevice.Lines
                                       Where l.LineIndex = LineIndex AndAlso l.LineType = HardwareLineTypeEnum.Output).FirstOrDefault

                    If CurrentLine IsNot Nothing Then
                        CurrentLine.State = HardwareLineStateEnum.Clear
                    End If

                End If

            End If

            Result = HardwareReturnCodeEnum.OK

        Catch Ex As Exception
            Result = HardwareReturnCodeEnum.CommunicationError
            Dim s As String
            s = "Error unsetting heartbeat line: " & Ex.Message
            ___BRDebug.Append(s)
        End Try

        ___BRDebug.ExitMethod()

        Return Result

    End Function

    ''' <summary>
    ''' Get the state of the specified line.
    ''' </summary>
    ''' <param name="ClientHandle">Client handle.</param>
    ''' <param name="ServiceDeviceIndex">Server device index.</param>
    ''' <param name="LineIndex">Line index.</param>
    ''' <returns>The line state, or #HardwareLineStateEnum.Clear if the client, device or line is not available.</returns>
    ''' <remarks>Not publicly exposed in legacy library. The ClientHandle validated the request.</remarks>
    ''' <history>17-Jan-2022    Ported to HS5</history>
    Public Function GetLineState(ClientHandle As UInt32, ServiceDeviceIndex As Integer, LineIndex As Integer) As HardwareLineStateEnum Implements IHardwareServer.GetLineState
        ___BRDebug.EnterMethod()

        Dim Result As HardwareLineStateEnum

        Try
            'Check for valid client 
            Dim Registered As Boolean = False
            ' Only checks the handle exists. LastCommunicationTime is not updated here, unlike
            ' Ping and the heartbeat methods.
            For Each client In mClients
                If client.ClientHandle = ClientHandle Then
                    Registered = True
                    Exit For
                End If
            Next
            If Not Registered Then

                Dim s As String = "Client not registered"
                ___BRDebug.ExitMethod(s)
                Return HardwareLineStateEnum.Clear

            End If

            'Get a reference to the device and check it is available
            Dim Device As DeviceBase = (From d As DeviceBase In mConfig.Devices
                                        Where d IsNot Nothing AndAlso d.DeviceReference = ServiceDeviceIndex).FirstOrDefault
            If Device Is Nothing Then
                Dim s As String = "Device " & ServiceDeviceIndex & " is not available"
                ___BRDebug.ExitMethod(s)
                Return HardwareLineStateEnum.Clear
            End If

            'Get a reference to the line and return its state
            Dim Line As Line = (From l1 As Line In Device.Lines
                                Where l1.LineIndex = LineIndex).FirstOrDefault
            If Line Is Nothing Then
                Dim s As String = "Line " & LineIndex & " is not available"
                ___BRDebug.ExitMethod(s)
                ' Clear is also the answer for every failure. A caller cannot tell an invalid
                ' request from a line that really is clear.
                Return HardwareLineStateEnum.Clear
            End If

            Result = Line.State

        Catch Ex As Exception
            Result = HardwareLineStateEnum.Clear
            Dim s As String = "Error getting line state: " & Ex.Message
            ___BRDebug.Append(s)
        End Try

        ___BRDebug.ExitMethod()

        Return Result

    End Function

#End Region

End Class
