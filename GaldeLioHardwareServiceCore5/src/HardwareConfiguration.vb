' Serializable reply that pairs a return status with a list of devices. Devices is the data
' member, and its backing field is ignored, so it is serialized once.
Imports System.Runtime.Serialization

''http://www.codeproject.com/Tips/495127/Sending-and-Receiving-Collection-using-JSON-with-u

<DataContract>
Public NotInheritable Class HardwareConfiguration
    <DataMember>
    Public Property Status As HardwareReturnCodeEnum = HardwareReturnCodeEnum.OK

    <IgnoreDataMember>
    Private mDevices As List(Of DeviceBase)

    Public Sub New()
        Devices = New List(Of DeviceBase)
    End Sub

    <DataMember>
    Public Property Devices As List(Of DeviceBase)
        Get
            Return mDevices
        End Get
        Set(value As List(Of DeviceBase))
            mDevices = value
        End Set
    End Property

    ''' <summary>
    ''' Empties the existing list in place and leaves Status as it was.
    ''' </summary>
    Public Sub Clear()
        mDevices.Clear()
    End Sub
End Class
