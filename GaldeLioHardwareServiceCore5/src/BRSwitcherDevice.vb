' Represents a switcher device of type BrSwitcher whose serial number and switcher type are data
' contract members, so they survive serialisation. Every device operation is a no-op. Open reports
' success without touching hardware, while reading, writing, closing and pulse handling do
' nothing. GetEvents returns an empty list, and neither parameter XML method transfers any data.
Imports GaldeLio.Common5
Imports SwitcherApi
Imports System.Collections.Specialized
Imports System.Runtime.Serialization


<DataContract()>
<DebuggerDisplay("BRSwitcherDevice {SerialNumber}")>
Public Class BRSwitcherDevice
    Inherits DeviceBase2


    <IgnoreDataMember>
    Private mLastOutputValues As New BitVector32(0)

    Private _serialNumber As String = ""
    <DataMember()>
    Public Property SerialNumber As String
        Get
            Return _serialNumber
        End Get
        Set(value As String)
            _serialNumber = value
        End Set
    End Property


    ''' <summary>
    ''' New instances use Channelx8 until SwitcherType is assigned; SetType leaves the value
    ''' unchanged.
    ''' </summary>
    Private _switcherType As SwitcherApi.SwitcherType = SwitcherApi.SwitcherType.Channelx8
    <DataMember()>
    Public Property SwitcherType As SwitcherApi.SwitcherType
        Get
            Return _switcherType
        End Get
        Set(value As SwitcherApi.SwitcherType)
            _switcherType = value
        End Set
    End Property


    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.BrSwitcher
        End Get
    End Property

    Public Sub SetType(newType As SwitcherApi.SwitcherType)
    End Sub


    Public Overrides Sub Close()

    End Sub

    Public Overrides Sub ReadInputs()

    End Sub

    Public Overrides Sub WriteOutputs()

    End Sub

    ''' <summary>
    ''' Returns True, so callers treat the device as opened although no connection or log is
    ''' created.
    ''' </summary>
    Public Overrides Function Open(logDir As String) As Boolean


        Return True

    End Function

    Public Overrides Function GetAdditionalParametersXml() As System.Xml.Linq.XElement
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False, so parameters supplied as XML are reported as not applied, and SerialNumber
    ''' is not read from them.
    ''' </summary>
    Public Overrides Function SetAdditionalParametersXml(node As System.Xml.Linq.XElement) As Boolean
        Dim res As Boolean = False

        Return res
    End Function

    Public Overrides Function GetEvents() As System.Collections.Generic.List(Of HardwareEvent)
        Return New List(Of HardwareEvent)
    End Function

    ''' <summary>
    ''' Returns False, reporting that no line changed, and leaves the line untouched.
    ''' </summary>
    Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean
        Dim res As Boolean = False

        Return res
    End Function

    Protected Friend Overrides Sub ResetOutputLineStates()

    End Sub

    Public Overrides Sub TurnOffPulses()

    End Sub
End Class
