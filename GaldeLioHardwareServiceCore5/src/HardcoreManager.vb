Imports Microsoft.AspNet.SignalR

''' <summary>
''' The SignalR hub through which web clients use the service. Each call runs on the service's own
''' methods, and its result, or the exception it raised, comes back in an ObjectResult.
''' </summary>
Public Class HardcoreManager
    Inherits Hub(Of IHardwareCallback)
    Implements IHardcoreSRHub

    ''' <summary>
    ''' Every access reads the shared HardwareServer.Instance, so each hub instance created for a
    ''' call works on the same server state.
    ''' </summary>
    Private Shared ReadOnly Property Server As HardwareServer
        Get
            Return HardwareServer.Instance
        End Get
    End Property

    ''' <summary>
    ''' Either the work's value or the exception it threw is wrapped, so no exception reaches the
    ''' SignalR caller. Callers must check the returned ObjectResult for an exception instead of
    ''' relying on a fault.
    ''' </summary>
    Private Shared Function Run(Of T)(work As Func(Of T)) As ObjectResult(Of T)
        Try
            Return New ObjectResult(Of T)(work())
        Catch ex As Exception
            Return New ObjectResult(Of T)(ex)
        End Try
    End Function

    ''' <summary>
    ''' Registers with the caller's own address, as the request shows it.
    ''' </summary>
    Public Function RegisterHttp(RegistrationKey As String, YourConnectionReference As String, sClientIdKey As String, ip As String) As ObjectResult(Of ClientRegistrationResult) Implements IHardcoreSRHub.RegisterHttp
        ' The address handed to the server comes from the OWIN request environment entry
        ' server.RemoteIpAddress, not from the ip argument.
        Return Run(Function() Server.RegisterHttp(RegistrationKey, YourConnectionReference, sClientIdKey, CStr(Context.Request.Environment("server.RemoteIpAddress"))))
    End Function

    Public Function UnregisterHttp(clientReference As String) As ObjectResult(Of HardwareReturnCodeEnum) Implements IHardcoreSRHub.UnregisterHttp
        Return Run(Function() Server.UnregisterHttp(clientReference))
    End Function

    ''' <summary>
    ''' Also puts this connection into the device's group, which receives the device's events.
    ''' </summary>
    Public Function SubscribeToDevice(clientReference As String, deviceReference As Integer) As ObjectResult(Of HardwareReturnCodeEnum) Implements IHardcoreSRHub.SubscribeToDevice
        Return Run(Function()
                       Dim result As HardwareReturnCodeEnum = Server.SubscribeHttp(clientReference, deviceReference)
                       ' The group is joined only after the server accepted the subscription. Its
                       ' name is the device reference's invariant string, for example 12 gives
                       ' "12", which matches the group names UpdateClients sends to. Wait blocks
                       ' so the connection is in the group before the result returns. If joining
                       ' fails, Run returns the exception, but the server-side subscription stays
                       ' in place.
                       If result = HardwareReturnCodeEnum.OK Then Groups.Add(Context.ConnectionId, ModGeneral.ToInvariantString(deviceReference)).Wait()
                       Return result
                   End Function)
    End Function

    Public Function UnsubscribeFromDevice(clientReference As String, deviceReference As Integer) As ObjectResult(Of HardwareReturnCodeEnum) Implements IHardcoreSRHub.UnsubscribeFromDevice
        Return Run(Function()
                       Dim result As HardwareReturnCodeEnum = Server.UnsubscribeHttp(clientReference, deviceReference)
                       ' Same as subscribing, reversed. The connection leaves the group only when
                       ' the server reports OK, so a failed unsubscribe keeps the connection
                       ' receiving that device's events.
                       If result = HardwareReturnCodeEnum.OK Then Groups.Remove(Context.ConnectionId, ModGeneral.ToInvariantString(deviceReference)).Wait()
                       Return result
                   End Function)
    End Function

    Public Function ReadLineState(clientReference As String, deviceReference As Integer, lineIndex As Integer) As ObjectResult(Of HardwareLineStateEnum) Implements IHardcoreSRHub.ReadLineState
        Return Run(Function() Server.GetLineStateHttp(clientReference, deviceReference, lineIndex))
    End Function

    Public Function WriteLineState(clientReference As String, deviceReference As Integer, lineIndex As Integer, newState As HardwareLineStateEnum, pulseDuration As TimeSpan) As ObjectResult(Of HardwareReturnCodeEnum) Implements IHardcoreSRHub.WriteLineState
        ' The pulse duration is passed through unchanged; its meaning for non-pulse states is left
        ' to the server.
        Return Run(Function() Server.SetHardwareLineHttp(clientReference, deviceReference, lineIndex, newState, pulseDuration))
    End Function

    Public Function GetDevices() As ObjectResult(Of List(Of HardwareDeviceInformation)) Implements IHardcoreSRHub.GetDevices
        Return Run(Function() Server.QueryHardwareSlim())
    End Function

    ''' <summary>
    ''' The lines of an enabled device; an unknown device gives an exception in the result.
    ''' </summary>
    Public Function GetLines(deviceReference As Integer) As ObjectResult(Of List(Of HardwareLineInformation)) Implements IHardcoreSRHub.GetLines
        ' No client reference is needed. An unmatched device makes EnabledDevice throw, and Run
        ' returns that ArgumentException.
        Return Run(Function() EnabledDevice(deviceReference).GetDeviceInformation().Lines)
    End Function

    ''' <summary>
    ''' One event per line of an enabled device, holding the line's current state.
    ''' </summary>
    Public Function GetDeviceState(deviceReference As Integer) As ObjectResult(Of List(Of HardwareEvent)) Implements IHardcoreSRHub.GetDeviceState
        Return Run(Function()
                       Dim device As DeviceBase = EnabledDevice(deviceReference)
                       ' Events are built straight from the device's lines and its ServerInfo,
                       ' without checking any subscription. The list is materialised here so the
                       ' lines are read inside Run's Try.
                       Return device.Lines.Select(Function(l) New HardwareEvent(device, l, device.ServerInfo)).ToList
                   End Function)
    End Function

    Public Function PingHttp(clientHandle As UInteger) As ObjectResult(Of HardwareReturnCodeEnum) Implements IHardcoreSRHub.PingHttp
        Return Run(Function() Server.Ping(clientHandle))
    End Function

    Private Shared Function EnabledDevice(deviceReference As Integer) As DeviceBase
        ' Only devices returned by GetAvailableHardware are searched. If two share a
        ' DeviceReference, the first one wins.
        Dim device As DeviceBase = Server.GetAvailableHardware().Devices.FirstOrDefault(Function(d) d.DeviceReference = deviceReference)
        ' The exception message is the description text of DeviceNotAvailable, so callers see the
        ' same wording as that return code.
        If device Is Nothing Then Throw New ArgumentException(EnumFunctions.GetEnumDescription(HardwareReturnCodeEnum.DeviceNotAvailable))
        Return device
    End Function
End Class
