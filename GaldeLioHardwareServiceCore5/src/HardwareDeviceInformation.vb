' Plain data holders describing a hardware device and its lines, with integer type and colour
' codes. DeviceBase3 adds only serialization metadata, naming XKeysDevice as a known type.
Imports System.Runtime.Serialization

Public Class HardwareDeviceInformation
    Public Property Handle As Integer

    Public Property Reference As Integer

    Public Property Description As String
    Public Property Type As Integer

    ''' <summary>
    ''' Starts as an empty list, so a new instance never has Nothing here.
    ''' </summary>
    Public Property Lines() As List(Of HardwareLineInformation) = New List(Of HardwareLineInformation)


End Class

Public Class HardwareLineInformation
    Public Property Index() As Integer
    Public Property Description() As String
    Public Property Type() As Integer
    Public Property Colour() As Integer
End Class

<DataContractAttribute()>
<KnownType(GetType(XKeysDevice))>
<DebuggerDisplay("{Description}")>
Public MustInherit Class DeviceBase3 : Inherits DeviceBase


End Class
