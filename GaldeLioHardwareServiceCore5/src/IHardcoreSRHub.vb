Imports GaldeLio.Common5

''' <summary>
''' Defines the functions available to HardwareCore
''' </summary>
Public Interface IHardcoreSRHub
    ''' <summary>
    ''' All hardware clients must first register with the hardware service.
    ''' A registration consists of a Registration key, a client IP Address
    ''' and a connection reference.
    ''' </summary>
    ''' <param name="RegistrationKey">String to indicate which hardware is to be associated with this ClientHandle</param>
    ''' <param name="YourConnectionReference">Allows a client to name a registration. If multiple instances register with the same reference only the first will be granted access.</param>
    ''' <param name="sClientIdKey">A value used to subsequently identify the client.</param>
    ''' <param name="ip">IP address</param>
    ''' <returns>A hardware return code and a unique ClientHandle.</returns>
    Function RegisterHttp(ByVal RegistrationKey As String, ByVal YourConnectionReference As String, ByVal sClientIdKey As String, ByVal ip As String) As ObjectResult(Of ClientRegistrationResult)

    ''' <summary>
    ''' If a client no longer wishes to access the hardware121 core it should invoke this method. This
    ''' will end all current line subscriptions and remove the client from the list of available clients.
    ''' </summary>
    ''' <param name="clientReference">The client handle provided during registration.</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    Function UnregisterHttp(ByVal clientReference As String) As ObjectResult(Of HardwareReturnCodeEnum)

    ''' <summary>
    ''' Adds a new device to the subscription list.
    ''' </summary>
    ''' <param name="clientReference">Guid of client</param>
    ''' <param name="deviceReference">Index of device</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    Function SubscribeToDevice(ByVal clientReference As String, ByVal deviceReference As Integer) As ObjectResult(Of HardwareReturnCodeEnum)

    ''' <summary>
    ''' Stops a client from receiving future Hardware Change Events from the device
    ''' </summary>
    ''' <param name="clientReference">Guid of client</param>
    ''' <param name="deviceReference">Index of device</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    Function UnsubscribeFromDevice(ByVal clientReference As String, ByVal deviceReference As Integer) As ObjectResult(Of HardwareReturnCodeEnum)

    ''' <summary>
    ''' Returns the On state of the requested line.
    ''' </summary>
    ''' <param name="clientReference">Guid of client</param>
    ''' <param name="deviceReference">Index of device</param>
    ''' <param name="lineIndex">Index of line within device. NOTE that these do not map directly onto patchbay numbers - see the Patch Bay configuration for this device</param>
    ''' <returns>HardwareLineStateEnum - The current state of the line</returns>
    Function ReadLineState(ByVal clientReference As String, ByVal deviceReference As Integer, ByVal lineIndex As Integer) As ObjectResult(Of HardwareLineStateEnum)

    ''' <summary>
    ''' Changes the state of an output line.
    ''' </summary>
    ''' <param name="clientReference">Guid of client</param>
    ''' <param name="deviceReference">Index of device</param>
    ''' <param name="lineIndex">Index of line within device. NOTE that these do not map directly onto patchbay numbers - see the Patch Bay configuration for this device</param>
    ''' <param name="newState">HardwareLineStateEnum - The required new state of the line</param>
    ''' <param name="pulseDuration">If this is a momentary change, how long should the line be held on for?</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    Function WriteLineState(ByVal clientReference As String, ByVal deviceReference As Integer, ByVal lineIndex As Integer, ByVal newState As HardwareLineStateEnum, ByVal pulseDuration As TimeSpan) As ObjectResult(Of HardwareReturnCodeEnum)

    ''' <summary>
    '''  This method allows a client to interrogate the server and find out what devices are available for use.
    ''' </summary>
    ''' <returns>List of hardware devices</returns>
    Function GetDevices() As ObjectResult(Of List(Of HardwareDeviceInformation))

    ''' <summary>
    ''' Retrieves the descriptions of lines based on their place in the patchbay.
    ''' </summary>
    ''' <param name="deviceReference">Index of device</param>
    ''' <returns>List of the lines associated with this device.</returns>
    Function GetLines(ByVal deviceReference As Integer) As ObjectResult(Of List(Of HardwareLineInformation))

    ''' <summary>
    ''' Returns the current in/out status of the specified device.
    ''' </summary>
    ''' <param name="deviceReference">Index of device</param>
    ''' <returns>List of events readable as name=value.</returns>
    Function GetDeviceState(ByVal deviceReference As Integer) As ObjectResult(Of List(Of HardwareEvent))

    ''' <summary>
    ''' A client may invoke this method to confirm that it is still connected to the hardware service.
    ''' Whatever action the client wants to take can still be taken (assuming no other client is 
    ''' subsequently written to.
    ''' </summary>
    ''' <param name="clientHandle">The client handle provided during registration.</param>
    ''' <returns>HardwareReturnCodeEnum - Result of method call</returns>
    Function PingHttp(ByVal clientHandle As UInt32) As ObjectResult(Of HardwareReturnCodeEnum)

End Interface
