Imports System.Runtime.Serialization

''' <summary>
''' Represents a link between two <see cref="Line"/> objects, and an <see cref="ActiveDevice"/> or <see cref="Line"/>.
''' </summary>
<DataContract()>
Public Class PatchBayLink

    ''' <summary>
    ''' Enum members are serialized by name under the data contract, so renaming a member breaks
    ''' peers that still use the old name.
    ''' </summary>
    Public Enum StatusEnum
        ''' <summary>
        ''' Indicates that the link is OK.
        ''' </summary>
        OK = 0
        Ready = 0

        ''' <summary>
        ''' Indicates that the link is invalid. In this case, the link should not operate, and the status of the lines should be left unchanged.
        ''' </summary>
        Invalid = 1
        Disabled = 1

    End Enum

    ''' <summary>
    ''' IsValid checks OneWay on its own path; every other value, including OneWayPulse and
    ''' OneWayToggle, is checked as two-way.
    ''' </summary>
    Public Enum DirectionEnum
        ''' <summary>
        ''' Indicates that the link operates in one direction only, that is, from line 1 to line 2.
        ''' </summary>
        OneWay = 1

        ''' <summary>
        ''' Indicates that the link operates in both directions, that is, from line 1 to line 2,
        ''' and from line 2 to line 1.
        ''' </summary>
        TwoWay = 2

        ''' <summary>
        ''' (One way line operated from a pulse signal. This feature is not yet implemented)
        ''' </summary>
        OneWayPulse = 3
        CrossPointOneWay = 3

        ''' <summary>
        ''' (One way line operated from a toggle signal. This feature is not yet implemented)
        ''' </summary>
        OneWayToggle = 4
        CrossPointToggle = 4

    End Enum

    Public Enum ActivationTypeEnum

        ''' <summary>
        ''' Indicates that the link is always active (but it must also meet the other criteria, such as
        ''' that line 1 is a source and line 2 is a destination).
        ''' </summary>
        Always = 0

        ''' <summary>
        ''' Indicates that the links is conditionally active. In this case, the link's activation depends on the status of a line or device.
        ''' </summary>
        Constrained = 1

    End Enum

    ''' <summary>
    ''' Gets the Guid (unique identifier) for this link.
    ''' </summary>
    <IgnoreDataMember()>
    Public Property Guid As Guid

    ''' <summary>
    ''' Gets or sets the reference number for the first device.
    ''' </summary>
    <DataMember()>
    Public Property Device1Reference As Integer = -1

    ''' <summary>
    ''' Gets or sets the reference number for the second device.
    ''' </summary>
    <DataMember()>
    Public Property Device2Reference As Integer = -1

    ''' <summary>
    ''' Gets or sets the reference number for the first line.
    ''' </summary>
    <DataMember()>
    Public Property Line1Reference As Integer = -1

    ''' <summary>
    ''' Gets or sets the reference number for the second line.
    ''' </summary>
    <DataMember()>
    Public Property Line2Reference As Integer = -1

    ''' <summary>
    ''' Gets or sets the status of the link.
    ''' </summary>
    <DataMember()>
    Public Property Status As PatchBayLink.StatusEnum = PatchBayLink.StatusEnum.OK

    ''' <summary>
    ''' Gets or sets a value that indicates the direction in which the link operates.
    ''' </summary>
    <DataMember()>
    Public Property Direction As PatchBayLink.DirectionEnum = PatchBayLink.DirectionEnum.OneWay

    ''' <summary>
    ''' Gets or sets the type of activation of a link. This can be either 'always', or 'conditional', and if it is conditional,
    ''' the link is activated according to the status of a line.
    ''' </summary>
    <DataMember()>
    Public Property ActivationType As PatchBayLink.ActivationTypeEnum = PatchBayLink.ActivationTypeEnum.Always

    ''' <summary>
    ''' Gets or sets the device index that the link is conditional on. For example, a link for a changeover line may
    ''' be conditional on an on air light on one of the mic inputs of a studio.
    ''' </summary>
    <DataMember()>
    Public Property ActivationDeviceIndex As Integer = -1

    ''' <summary>
    ''' Gets or sets the line number that the link is conditional on.
    ''' </summary>
    <DataMember()>
    Public Property ActivationLineNumber As Integer = -1

    ''' <summary>
    ''' Guid is excluded from the contract, so each instance built here gets a fresh identity
    ''' and a received link does not carry the sender's Guid.
    ''' </summary>
    Public Sub New()

        Me.Guid = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' Determines whether the link is valid.
    ''' </summary>
    Public Function IsValid(ByVal device1 As DeviceBase, ByVal line1 As Line, ByVal device2 As DeviceBase, ByVal line2 As Line) As Boolean

        ' Set first so that every early return below leaves the link marked Invalid; only a
        ' full pass reaches OK.
        Me.Status = StatusEnum.Invalid

        ' Devices are only checked for Nothing; their contents play no part in the result.
        If device1 Is Nothing Or device2 Is Nothing Or line1 Is Nothing Or line2 Is Nothing Then
            Return False
        End If

        If line1.LineType = HardwareLineTypeEnum.None Then
            Return False
        End If

        If Me.Direction = DirectionEnum.OneWay Then
            If line2.LineType = HardwareLineTypeEnum.Input Or line2.LineType = HardwareLineTypeEnum.Unused Then
                Return False
            End If
        Else
            ' Every other direction requires both lines to be neither Input nor Unused.
            If line1.LineType = HardwareLineTypeEnum.Input Or line1.LineType = HardwareLineTypeEnum.Unused Then
                Return False
            End If
            If line2.LineType = HardwareLineTypeEnum.Input Or line2.LineType = HardwareLineTypeEnum.Unused Then
                Return False
            End If
        End If

        Me.Status = StatusEnum.OK
        Return True


    End Function

End Class
