''' <summary>
''' The state of a line. Clear and Set are 0 and 1, so a Boolean-like 0/1 casts to them. Where the
''' configuration app uses another name for a state, both names hold the same value.
''' </summary>
Public Enum HardwareLineStateEnum
    Clear = 0
    Inactive = 0
    [Set] = 1
    Active = 1
    Pulse = 2
    Flash = 3
    Invalid = 4
    Unknown = 5
    NotConfigured = 6
    NotSet = 7
End Enum

''' <summary>
''' The kind of device. Stored in the configuration file as its number, with Disabled as 0. The
''' configuration app's names for the same kinds hold the same values.
''' </summary>
Public Enum HardwareDeviceTypeEnum
    Disabled = 0
    AdvantechDAQNavi = 1
    Advantech = 1
    DAQNavi = 1
    DAQNaviDevice = 1
    Joystick = 2
    JoystickDevice = 2
    VirtualNetwork = 3
    Network = 3
    VirtualNetworkDevice = 3
    Virtual_Network_5 = 3
    RS232 = 4
    COMPort = 4
    RS232KMDevice = 4
    KMTronic = 5
    KMTronicDevice = 5
    BmcmUsbPio = 6
    BMCM_USBPIO = 6
    BMCM_PIO = 6
    BMCMUSBPIODevice = 6
    BrSwitcher = 7
    GaldeLio24_Switcher = 7
    AeqReceiveGpo = 8
    ReceiveAEQ = 8
    ReceiveAEQVirtualGPO = 8
    ReceiverGPO = 8
    AeqSendGpi = 9
    SendAEQ = 9
    SendAEQVirtualGPI = 9
    PortalGPI = 9
    XKeys = 10
    XKeys_10 = 10
    XKeysDevice = 10
    K8055 = 11
    Virtual_Masterswitch_3 = 12
End Enum

''' <summary>
''' Whether a configured device is in use. Missing, NotAvailable and Removable all mean a
''' configured device that is not present; Available is Enabled.
''' </summary>
Public Enum AvailabilityEnum
    Disabled = 0
    Enabled = 1
    Available = 1
    Missing = 2
    NotAvailable = 2
    Removable = 2
    AlwaysEnabled = 3
End Enum

''' <summary>
''' The direction of a line. Stored in the configuration file as its number.
''' </summary>
Public Enum HardwareLineTypeEnum
    None = 0
    Empty = 0
    Input = 1
    Input_1 = 1
    Output = 2
    Output_2 = 2
    InputOutput_3 = 3
    Unused = 4
End Enum

Public Enum HardwareClientConnectionStateEnum
    Invalid = 0
    Connected = 1
    Disconnected = 2
End Enum

''' <summary>
''' The state of a client's channel, with the same values as WCF's CommunicationState.
''' </summary>
Public Enum HardwareCommunicationState
    Created = 0
    Opening = 1
    Opened = 2
    Closing = 3
    Closed = 4
    Faulted = 5
End Enum
