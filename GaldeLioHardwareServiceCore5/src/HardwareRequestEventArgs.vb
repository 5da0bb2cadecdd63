''' <summary>
''' Event data for a client's request to the hardware service: the client's endpoint and connection
''' handle, plus either a status message or a device and line index, optionally with the requested
''' on/off state. Each constructor fills only its own fields. The rest keep their defaults: zero
''' indices, an empty message and a False line state.
''' </summary>
Public NotInheritable Class HardwareRequestEventArgs
    Inherits EventArgs
    Public Sub New(ByRef addr As Net.IPEndPoint, ByRef connectionHandle As Integer, Optional ByRef message As String = "")
        ClientAddress = addr
        ClientHandle = connectionHandle
        StatusMessage = message
    End Sub

    Public Sub New(ByRef addr As Net.IPEndPoint, ByRef deviceNum As Integer, ByRef lineNum As Integer, ByRef connectionHandle As Integer)
        ClientAddress = addr
        ServiceDeviceIndex = deviceNum
        DeviceLineIndex = lineNum
        ClientHandle = connectionHandle
    End Sub

    Public Sub New(ByRef addr As Net.IPEndPoint, ByRef deviceNum As Integer, ByRef lineNum As Integer, ByRef NewState As Boolean, ByRef connectionHandle As Integer)
        ClientAddress = addr
        ServiceDeviceIndex = deviceNum
        DeviceLineIndex = lineNum
        NewLineState = NewState
        ClientHandle = connectionHandle
    End Sub

    Public Property ClientAddress As Net.IPEndPoint = Nothing
    Public Property ClientHandle As Integer = 0
    Public Property ServiceDeviceIndex As Integer = 0
    Public Property DeviceLineIndex As Integer = 0
    Public Property NewLineState As Boolean
    Public Property StatusMessage As String = ""

End Class
