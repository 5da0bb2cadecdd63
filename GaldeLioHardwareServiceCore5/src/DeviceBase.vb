' Defines the contract each hardware device implements, along with the state the server shares
' with it: lines, line counts, handle, references and run-time flags. Properties marked DataMember
' are serialised, and those marked IgnoreDataMember are not. The KnownType list lets a data
' contract serialiser rebuild the listed concrete subclasses from a DeviceBase reference. Each
' device sets up its own Serilog file logger through InitLog.
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports System.Xml.Linq
Imports Serilog

<DataContract(), KnownType(GetType(DAQNaviDevice)), KnownType(GetType(JoystickDevice)),
        KnownType(GetType(RS232Device)), KnownType(GetType(VirtualNetworkDevice)),
        KnownType(GetType(BmcmUsbPioDevice)), KnownType(GetType(KMTronicDevice)), KnownType(GetType(DeviceBase2)), KnownType(GetType(DeviceBase3))>
<DebuggerDisplay("{Description}")>
Public MustInherit Class DeviceBase

    ''' <summary>
    ''' There is one base value per device family, and the values are at least 100 apart.
    ''' </summary>
    Public Const DeviceBaseIndexDAQ As Integer = 0
    Public Const DeviceBaseIndexJoystick As Integer = 100
    Public Const DeviceBaseIndexVirtualNetwork As Integer = 300
    Public Const DeviceBaseIndexRS232 As Integer = 400
    Public Const DeviceBaseIndexKMTronic As Integer = 500
    Public Const DeviceBaseIndexBmcmUsbPio As Integer = 600
    Public Const DeviceBaseIndexBrSwitcher As Integer = 700
    Public Const DeviceBaseIndexAeqGpo As Integer = 800
    Public Const DeviceBaseIndexAeqGpi As Integer = 900
    Public Const DeviceBaseIndexXKeys As Integer = 1000

    <IgnoreDataMember()>
    Public MustOverride ReadOnly Property Type() As HardwareDeviceTypeEnum
    Public MustOverride Function Open(logDir As String) As Boolean
    Public MustOverride Sub Close()
    Public MustOverride Function GetAdditionalParametersXml() As XElement
    Public MustOverride Function SetAdditionalParametersXml(node As XElement) As Boolean
    Public MustOverride Sub ReadInputs()
    Public MustOverride Sub WriteOutputs()
    Public MustOverride Sub TurnOffPulses()
    Public MustOverride Function GetEvents() As List(Of HardwareEvent)
    Public MustOverride Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean
    <IgnoreDataMember()>
    Friend Property HaveReadOutputStates As Boolean
    <IgnoreDataMember()>
    Public Property FlashingNowOn As Boolean
    <IgnoreDataMember()>
    Public Property CanPulse As Boolean
    <IgnoreDataMember()>
    Public Property CanFlash As Boolean
    <IgnoreDataMember()>
    Public Property ServerInfo As ServerInfo
    <DataMember()>
    Public Property Modified As Boolean
    <DataMember()>
    Public Property Lines As List(Of Line)
    <DataMember()>
    Public Property UserReference As Integer
    <DataMember()>
    Public Property Availability As AvailabilityEnum
    <DataMember()>
    Public Property DeviceHandle As Long
    <DataMember()>
    Public Property DeviceReference As Integer
    <DataMember()>
    Public Property InputLineCount As Integer
    <DataMember()>
    Public Property ExtraInputLineCount As Integer
    <DataMember()>
    Public Property OutputLineCount As Integer
    <DataMember()>
    Public Property ExtraOutputLineCount As Integer
    <IgnoreDataMember()>
    Public Property HasSubscribers As Boolean
    <DataMember()>
    Public Property Description As String

    ''' <summary>
    ''' -1 is the starting value for the handle and both references. Lines starts as an empty list
    ''' rather than Nothing, so it can be iterated at once.
    ''' </summary>
    Public Sub New()
        Me.DeviceHandle = -1
        Me.DeviceReference = -1
        UserReference = -1
        Description = ""
        Me.Lines = New List(Of Line)()
    End Sub

    ''' <summary>
    ''' These do nothing by default. A device that tracks change events overrides them to copy
    ''' current line values into previous ones.
    ''' </summary>
    Protected Friend Overridable Sub ResetInputLineStates()
    End Sub

    Protected Friend Overridable Sub ResetOutputLineStates()
    End Sub

    Public Overridable Sub Reset()
    End Sub

    ''' <summary>
    ''' Builds a snapshot for clients containing the device's identity and each line's colour,
    ''' description, index and type, but not the line's current on or off state.
    ''' </summary>
    Public Overridable Function GetDeviceInformation() As HardwareDeviceInformation
        Dim ret As New HardwareDeviceInformation()
        ret.Description = Me.Description
        ret.Handle = Me.DeviceHandle
        ret.Reference = Me.DeviceReference
        ret.Type = Me.Type

        For Each l In Me.Lines
            ret.Lines.Add(New HardwareLineInformation() With {
                .Colour = l.Color,
                .Description = l.Description,
                .Index = l.LineIndex,
                .Type = l.LineType
                })
        Next

        Return ret
    End Function

    ''' <summary>
    ''' This stays Nothing until InitLog runs, which is why callers use Logger?.
    ''' </summary>
    Friend ReadOnly Property Logger As ILogger
    Public Overridable Sub InitLog(path As String)
        ' Sets the read-only property through its backing field. Logs at Information level and
        ' above to a file, starts a new file at 100 * 1024 * 1024 = 104,857,600 bytes, and keeps
        ' at most HardwareServer.LogFileAgeDays files. IPEndPoint values are logged as their
        ' address text and port.
        _Logger = New LoggerConfiguration().MinimumLevel.Information().Destructure.ByTransforming(Of System.Net.IPEndPoint)(Function(ip) New With {.Address = ip.Address.ToString, ip.Port}).WriteTo.File(path, outputTemplate:="{Timestamp:yyyy-MM-dd HH:mm:ss.fff zzz} [{Level:u3}] {Message:lj}{NewLine}{Exception}", rollOnFileSizeLimit:=True, fileSizeLimitBytes:=100 * 1024 * 1024, retainedFileCountLimit:=HardwareServer.LogFileAgeDays).CreateLogger()
    End Sub
End Class
