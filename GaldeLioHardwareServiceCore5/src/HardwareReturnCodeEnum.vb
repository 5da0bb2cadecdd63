' Lists the result codes the hardware service returns, numbered 100 for OK and 101 to 118 for each
' failure. Every failure member carries a Description attribute holding readable text for that
' code.
Imports System.ComponentModel

Public Enum HardwareReturnCodeEnum
    ''' <summary>
    ''' OK alone has no Description attribute, so code that reads the attribute text must cope with
    ''' it being absent.
    ''' </summary>
    OK = 100
    <Description("Device Not Available")>
    DeviceNotAvailable = 101
    <Description("Line Not Available")>
    LineNotAvailable = 102
    <Description("Too Many Clients")>
    TooManyClients = 103
    <Description("Already Subscribed")>
    AlreadySubscribed = 104
    <Description("Not Subscribed")>
    NotSubscribed = 105
    <Description("Not Registered")>
    NotRegistered = 106
    <Description("Already Registered")>
    AlreadyRegistered = 107
    <Description("Communication Error")>
    CommunicationError = 108
    <Description("Configuration Not Found")>
    ConfigurationNotFound = 109
    <Description("Invalid Registration Key")>
    InvalidRegistrationKey = 110
    <Description("Invalid Parameter")>
    InvalidParameter = 111
    <Description("Not An Input Line")>
    NotAnInputLine = 112
    <Description("Not An Output Line")>
    NotAnOutputLine = 113
    <Description("Internal Error")>
    InternalError = 114
    <Description("Heartbeat Line Not Registered")>
    HeartbeatLineNotRegistered = 115
    <Description("Timed Out")>
    TimedOut = 116
    <Description("Permission Denied")>
    PermissionDenied = 117
    ''' <summary>
    ''' The codes run without gaps from 100 to 118, so appending new codes after 118 keeps the
    ''' stored numbers stable.
    ''' </summary>
    <Description("General Failure")>
    FAIL_GENERAL = 118
End Enum
