Imports System.ServiceModel
Imports GaldeLio.Common5

''' <summary>
''' Defines the functions available to HardwareLines
''' </summary>
<ServiceContract([SessionMode]:=SessionMode.Required, CallbackContract:=GetType(IHardwareCallback))>
Public Interface IHardwareServer

    ''' <summary>
    ''' All hardware clients must first register with the hardware service.
    ''' A registration consists of a Registration key, a client IP Address
    ''' and a connection reference.
    ''' </summary>
    ''' <param name="RegistrationKey">String to indicate which hardware is to be associated with this ClientHandle</param>
    ''' <param name="YourConnectionReference">Allows a client to name a registration. If multiple instances register with the same reference only the first will
    ''' be granted access. Only the same user on the same machine can re-register with this reference.
    ''' This allows for a single user workstation while still permitting reconnection in the event
    ''' of a communication error. It also prevents a orphaned client connection from holding onto
    ''' resources.</param>
    ''' <param name="ClientHandle">this is an output reference which will be used to identify subsequent client requests</param>
    ''' <param name="sClientIdKey">this is a string which should be passed with the registration key for each instruction. Clients which do not use this key will be refused access.
    ''' This prevents accidental instructions from unknown clients from interferring with the hardware core.</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    <OperationContract()>
    Function Register(ByVal RegistrationKey As String, ByVal YourConnectionReference As String, ByRef clientHandle As UInteger, ByRef sClientIdKey As String) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Obtain separate list of Input and Output lines and their current state.
    ''' </summary>
    ''' <returns>A Hardware Configuration object describing the hardware devices, they input and output lines and their current state.</returns>
    <OperationContract()>
    Function QueryHardware() As HardwareConfiguration

    ''' <summary>
    ''' Obtain separate list of Input and Output lines and their current state.
    ''' </summary>
    ''' <returns>A Hardware Configuration object describing the hardware devices, they input and output lines and their current state.</returns>
    <OperationContract()>
    Function QueryHardware2() As HardwareConfiguration

    ''' <summary>
    ''' Obtain separate list of Input and Output lines and their current state.
    ''' </summary>
    ''' <returns>A Hardware Configuration object describing the hardware devices, they input and output lines and their current state.</returns>
    <OperationContract()>
    Function QueryHardware3() As HardwareConfiguration

    ''' <summary>
    ''' Obtains a smaller package of information to describe hardware devices and their state.
    ''' </summary>
    ''' <returns>A list of <c>HardwareDeviceInformation</c> objects.</returns>
    ''' <remarks>
    ''' This method is much faster to parse than the normal hardware configuration and state information.
    ''' </remarks>
    <OperationContract>
    Function QueryHardwareSlim() As List(Of HardwareDeviceInformation)

    ''' <summary>
    ''' Specifies a hardware line which is required to be subscribed to when clients want to listen for change events.
    ''' </summary>
    ''' <param name="ClientHandle">The client handle provided during registration.</param>
    ''' <param name="ServiceDeviceNumber">Index of the device to be queried</param>
    ''' <param name="LineNumber">Index of line to be subscribed to</param>
    ''' <param name="outLineState">On an OK subscription the current state of that line will be returned.</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    <OperationContract()>
    Function SubscribeWithStateReturn(ByVal ClientHandle As UInteger, ByVal ServiceDeviceNumber As Integer, ByVal LineNumber As Integer,
                  ByRef outLineState As Boolean) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Specifies a hardware line which is required to be subscribed to when clients want to listen for change events.
    ''' </summary>
    ''' <param name="ClientHandle">The client handle provided during registration.</param>
    ''' <param name="ServiceDeviceNumber">Index of the device to be queried</param>
    ''' <param name="LineNumber">Index of line to be subscribed to</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    <OperationContract()>
    Function Subscribe(ByVal ClientHandle As UInteger, ByVal ServiceDeviceNumber As Integer, ByVal LineNumber As Integer) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Remove a line from the set of lines which are being actively monitored.
    ''' </summary>
    ''' <param name="ClientHandle">The client handle provided during registration.</param>
    ''' <param name="ServiceDeviceNumber">Index of the device to be queried</param>
    ''' <param name="LineNumber">Index of line to be unsubscribed from</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    <OperationContract()>
    Function Unsubscribe(ByVal ClientHandle As UInteger, ByVal ServiceDeviceNumber As Integer, ByVal LineNumber As Integer) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Set the state of an output hardware line.
    ''' </summary>
    ''' <param name="ClientHandle">The client handle provided during registration.</param>
    ''' <param name="ServiceDeviceNumber">Index of the device to be queried</param>
    ''' <param name="LineNumber">Index of line to be set</param>
    ''' <param name="newState">State to set line to.</param>
    ''' <param name="PulseDuration">If the line is required to go On for a period of time specify
    '''   that duration here. Otherwise specify TimeSpan.Zero</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    <OperationContract()>
    Function SetHardwareLine(ByVal ClientHandle As UInteger, ByVal ServiceDeviceNumber As Integer, ByVal LineNumber As Integer,
                         ByVal newState As HardwareLineStateEnum, ByVal PulseDuration As TimeSpan) As HardwareReturnCodeEnum


    ''' <summary>
    ''' If a client no longer wishes to access the hardware121 core it should invoke this method. This
    ''' will end all current line subscriptions and remove the client from the list of available clients.
    ''' </summary>
    ''' <param name="ClientHandle">The client handle provided during registration.</param>
    ''' <param name="CheckIP">(default=true) Whether to check the IP address against that held in the registration record – if true and the IP is different then the request is refused. Set to false if the request is coming from another service on the same server.</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    <OperationContract()>
    Function UnRegister(ByVal ClientHandle As UInteger, Optional CheckIP As Boolean = True) As HardwareReturnCodeEnum


    ''' <summary>
    ''' If a client wishes to confirm that it is still connected to the hardware service then
    ''' this method can be called. It returns immediately. A proper response (Enums.ResponseOK)
    ''' in the value returned from the method does not guarantee that the client is connected. It
    ''' does indicate that whatever action the client wants to take can still be taken (assuming no
    ''' other client is subsequently written to.
    ''' </summary>
    ''' <param name="ClientHandle">The client handle provided during registration.</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    <OperationContract()>
    Function Ping(ByVal ClientHandle As UInteger) As HardwareReturnCodeEnum

    ''' <summary>
    ''' This method allows a client to interrogate the server and find out what devices and lines
    ''' are available for use.
    ''' </summary>
    ''' <returns>An List(Of EventDeviceInformation) object holding all available hardware devices and their lines</returns>
    <OperationContract()>
    Function GetAvailableHardware() As HardwareConfiguration

    ''' <summary>
    ''' Called after obtaining the available hardware configuration AND making any necessary changes to either input or output lines.
    ''' </summary>
    ''' <param name="config">HardwareConfiguration to be used</param>
    ''' <returns>A Enums.ResponseOK reference on a good result</returns>
    <OperationContract()>
    Function SetHardwareConfig(ByVal config As HardwareConfiguration) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Specifies that the specified Line is required to be subscribed to when clients want to listen for change events.
    ''' </summary>
    ''' <param name="ClientHandle">The client handle provided during registration.</param>
    ''' <param name="DeviceIndex">The 0-based reference of the device</param>
    ''' <param name="LineIndex">The 0-based reference of the device</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    <OperationContract()>
    Function RegisterHeartbeatLine(ByVal ClientHandle As UInteger, ByVal DeviceIndex As Integer, ByVal LineIndex As Integer) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Removes a line previously registered as a heartbeat line.
    ''' </summary>
    ''' <param name="ClientHandle">The client handle provided during registration.</param>
    ''' <param name="DeviceIndex">The 0-based reference of the device</param>
    ''' <param name="LineIndex">The 0-based reference of the line</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    <OperationContract()>
    Function UnregisterHeartbeatLine(ByVal ClientHandle As UInteger, ByVal DeviceIndex As Integer, ByVal LineIndex As Integer) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Returns the Enums.LineStateEnum of the line requested.
    ''' </summary>
    ''' <param name="ClientHandle">The client handle provided during registration.</param>
    ''' <param name="ServiceDeviceIndex">The 0-based reference of the device</param>
    ''' <param name="LineIndex">The 0-based reference of the device</param>
    ''' <returns>Returns the HardwareLineStateEnum of the line requested.</returns>
    <OperationContract()>
    Function GetLineState(ByVal ClientHandle As UInteger, ByVal ServiceDeviceIndex As Integer, ByVal LineIndex As Integer) As HardwareLineStateEnum

    ''' <summary>
    ''' Returns the On or Off state of the requested Line.
    ''' </summary>
    ''' <param name="ClientHandle">The client handle provided during registration.</param>
    ''' <param name="ServiceDeviceIndex">The 0-based reference of the device</param>
    ''' <param name="LineIndex">The 0-based reference of the device</param>
    ''' <returns>True if the line is on. Otherwise false.</returns>
    <OperationContract()>
    Function GetLineIsOn(ByVal ClientHandle As UInteger, ByVal ServiceDeviceIndex As Integer, ByVal LineIndex As Integer) As Boolean

    ''' <summary>
    ''' Returns the admin status as a string of the server. For diagnostic/admin purposes.
    ''' </summary>
    ''' <returns>A string</returns>
    ''' <remarks>Not in the callback contract - a string cannot be returned via other methods!</remarks>
    <OperationContract>
    Function AdminQueryState(ByVal Password As String) As String

    ''' <summary>
    ''' Returns the administrative state of the hardware server as an object. Can only be called if the correct log-in credentials are provided.
    ''' </summary>
    ''' <returns>HardwareServerState - The current state of the server</returns>
    ''' <remarks>Not in the callback contract - a clients callback address is not available!</remarks>
    <OperationContract>
    Function AdminQueryStateObject(ByVal Password As String) As HardwareServerState

    ''' <summary>
    ''' Identifies the caller by password rather than by client handle, as AdminQueryState and
    ''' AdminQueryStateObject do. It returns states for many lines in one call, where GetLineState
    ''' and GetLineIsOn read one line per call.
    ''' </summary>
    <OperationContract()>
    Function GetAllLineStates(ByVal Password As String) As List(Of CurrentLineState)

    ''' <summary>
    ''' Subscribes a client connected via SignalR to receive notifications of events across ALL lines on ALL devices on a port
    ''' </summary>
    ''' <param name="ClientHandle"></param>
    ''' <remarks>This is available purely for use by SignalR clients who have no real callback address like ones connected via net.tcp binding.</remarks>
    <OperationContract()>
    Function SubscribeToMonitoring(ByVal ClientHandle As Integer) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Takes an Integer handle, as SubscribeToMonitoring does, while Register hands out a UInteger.
    ''' Handles above Integer.MaxValue (2147483647) do not fit, and CInt on such a value throws
    ''' OverflowException. Pass the same handle that was used to subscribe so that the monitoring
    ''' entry matches.
    ''' </summary>
    <OperationContract()>
    Function UnsubscribeFromMonitoring(ByVal ClientHandle As Integer) As HardwareReturnCodeEnum

    ''' <summary>
    ''' The patch bay comes back through the ByRef parameter, which WCF sends back to the caller
    ''' with the reply. The returned code reports the outcome, so check it before using config.
    ''' </summary>
    <OperationContract()>
    Function GetPatchBayConfiguration(ByRef config As PatchBay) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Takes a whole PatchBay, the same type that GetPatchBayConfiguration returns. Line indexes
    ''' used elsewhere do not map directly onto patch bay numbers, so this mapping is what ties the
    ''' two together.
    ''' </summary>
    <OperationContract()>
    Function SetPatchBayConfiguration(ByVal config As PatchBay) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Returns a System.Version, which clients can compare with the usual Version operators.
    ''' </summary>
    <OperationContract()>
    Function GetVersion() As Version

End Interface
