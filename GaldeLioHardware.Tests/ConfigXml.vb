' Builds the service's XML configuration with VB XML literals. Device writes the fields every
' device has plus numbered hardware lines, and the other builders fill device-specific
' additionalParameters and then call it. Devices, Link and PatchBay wrap elements into the file's
' lists. The port constants are fixed loopback ports that the built devices use and that the
' tests' senders and peers bind to.
Imports GaldeLio.HardwareServiceCore5

''' <summary>
''' Builds configuration files in the form the service reads.
''' </summary>
Friend Module ConfigXml
    ''' <summary>
    ''' Six consecutive ports, from 17300 to 17305, each with one role, so peers bound by one test
    ''' do not clash with the device's own listeners.
    ''' </summary>
    Public Const VndTcpPort As Integer = 17300
    Public Const VndUdpPort As Integer = 17301
    Public Const VndUdpSendPort As Integer = 17302
    Public Const VndTcpConnectPort As Integer = 17303
    Public Const KMTronicPeerPort As Integer = 17304
    Public Const KMTronicLocalPort As Integer = 17305

    Public Function Devices(ParamArray items() As XElement) As XElement
        Return <devices><%= items %></devices>
    End Function

    ''' <summary>
    ''' Lines are numbered from 1, with the first `inputs` lines as inputs and the rest as outputs:
    ''' 16 inputs and 8 outputs give inputs 1–16 and outputs 17–24. The description is the enum name
    ''' and the reference, such as "VirtualNetwork 300". With no inputs or outputs, hardwareLines is
    ''' empty.
    ''' </summary>
    Public Function Device(type As HardwareDeviceTypeEnum, reference As Integer, Optional handle As Long = 0, Optional parameters As XElement = Nothing, Optional inputs As Integer = 0, Optional outputs As Integer = 0) As XElement
        Return <device>
                   <deviceType><%= CInt(type) %></deviceType>
                   <deviceHandle><%= handle %></deviceHandle>
                   <deviceReference><%= reference %></deviceReference>
                   <description><%= $"{type} {reference}" %></description>
                   <availability><%= CInt(AvailabilityEnum.Enabled) %></availability>
                   <%= If(parameters, <additionalParameters/>) %>
                   <hardwareLines>
                       <%= From i In Enumerable.Range(1, inputs + outputs)
                           Select <hardwareLine>
                                      <lineIndex><%= i %></lineIndex>
                                      <lineType><%= CInt(If(i <= inputs, HardwareLineTypeEnum.Input, HardwareLineTypeEnum.Output)) %></lineType>
                                      <colour>0</colour>
                                      <activeLow>0</activeLow>
                                      <description><%= $"Line {i}" %></description>
                                  </hardwareLine> %>
                   </hardwareLines>
               </device>
    End Function

    ''' <summary>
    ''' A virtual network device listening on TCP and UDP and sending by UDP and TCP connect to this
    ''' machine, with its 16 inputs and 8 outputs.
    ''' </summary>
    Public Function NetworkDevice(Optional reference As Integer = 300, Optional settings As XElement = Nothing) As XElement
        Dim parameters As XElement = <additionalParameters>
                                         <tcpListenEnabled>true</tcpListenEnabled>
                                         <tcpListenPort><%= VndTcpPort %></tcpListenPort>
                                         <udpListenEnabled>true</udpListenEnabled>
                                         <udpListenPort><%= VndUdpPort %></udpListenPort>
                                         <udpSendEnabled>true</udpSendEnabled>
                                         <udpSendAddress>127.0.0.1</udpSendAddress>
                                         <udpSendPort><%= VndUdpSendPort %></udpSendPort>
                                         <tcpConnectEnabled>true</tcpConnectEnabled>
                                         <tcpConnectAddress>127.0.0.1</tcpConnectAddress>
                                         <tcpConnectPort><%= VndTcpConnectPort %></tcpConnectPort>
                                     </additionalParameters>
        ' Only the children of settings are appended after the defaults, so its own element name
        ' does not matter; a repeated name is added again rather than replacing the default.
        If settings IsNot Nothing Then parameters.Add(settings.Elements)
        Return Device(HardwareDeviceTypeEnum.VirtualNetwork, reference, 1, parameters, 16, 8)
    End Function

    ''' <summary>
    ''' A KMTronic relay board on the LAN, reference 500, talking to 127.0.0.1 on the KMTronic ports.
    ''' </summary>
    Public Function KMTronicLanBoard() As XElement
        Dim settings As XElement = <additionalParameters>
                                       <deviceType>1</deviceType>
                                       <portName></portName>
                                       <lanIpAddress>127.0.0.1</lanIpAddress>
                                       <lanUdpSourcePort><%= KMTronicLocalPort %></lanUdpSourcePort>
                                       <lanUdpDestinationPort><%= KMTronicPeerPort %></lanUdpDestinationPort>
                                   </additionalParameters>
        Dim board As XElement = Device(HardwareDeviceTypeEnum.KMTronic, 500, 1, settings)
        ' The board is written with no hardwareLines element at all.
        board.Element("hardwareLines").Remove()
        Return board
    End Function

    Public Function DaqDevice() As XElement
        Return Device(HardwareDeviceTypeEnum.AdvantechDAQNavi, 0, 0, Nothing, 8, 8)
    End Function

    Public Function Link(device1 As Integer, line1 As Integer, device2 As Integer, line2 As Integer, direction As PatchBayLink.DirectionEnum,
                         Optional activationDevice As Integer = -1, Optional activationLine As Integer = -1) As XElement
        Return <link>
                   <device1><%= device1 %></device1>
                   <line1><%= line1 %></line1>
                   <device2><%= device2 %></device2>
                   <line2><%= line2 %></line2>
                   <direction><%= CInt(direction) %></direction>
                   <activationType><%= If(activationDevice < 0, PatchBayLink.ActivationTypeEnum.Always, PatchBayLink.ActivationTypeEnum.Constrained) %></activationType>
                   <activationDevice><%= activationDevice %></activationDevice>
                   <activationLine><%= activationLine %></activationLine>
               </link>
    End Function

    Public Function PatchBay(ParamArray links() As XElement) As XElement
        ' The links go inside a links element within patchBay.
        Return <patchBay><links><%= links %></links></patchBay>
    End Function
End Module
