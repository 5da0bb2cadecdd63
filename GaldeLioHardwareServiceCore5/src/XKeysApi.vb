Imports PIEHidDotNet

''' <summary>
''' Finds the X-keys units attached to this machine and describes them as devices.
''' </summary>
Public NotInheritable Class XKeysApi

    Public Enum XKeysDeviceTypeEnum
        GPIO = 0
        XK3 = 1
        XK12 = 2
        XkeysMatrix_3 = 3
    End Enum

    ''' <summary>
    ''' The product ids of the supported units (each unit has one id per USB endpoint mode).
    ''' </summary>
    Private Shared ReadOnly TypesByPid As New Dictionary(Of Integer, XKeysDeviceTypeEnum) From {
        {1351, XKeysDeviceTypeEnum.GPIO}, {1354, XKeysDeviceTypeEnum.GPIO},
        {1221, XKeysDeviceTypeEnum.XK3}, {1224, XKeysDeviceTypeEnum.XK3},
        {1192, XKeysDeviceTypeEnum.XK12}, {1195, XKeysDeviceTypeEnum.XK12}}

    ''' <summary>
    ''' The units found by the last EnumerateDevices, each with DeviceHandle set to its product id.
    ''' </summary>
    Public Shared ReadOnly Property Devices As New List(Of XKeysDevice)

    Public Shared Function XKeyTypeFromPID(pid As Integer) As XKeysDeviceTypeEnum
        Dim type As XKeysDeviceTypeEnum = XKeysDeviceTypeEnum.GPIO
        TypesByPid.TryGetValue(pid, type)
        Return type
    End Function

    ''' <summary>
    ''' Refreshes Devices with the supported units that answer on the keyboard usage page with
    ''' 36-byte reports, as XKeysDevice.Open expects.
    ''' </summary>
    Public Shared Sub EnumerateDevices()
        Devices.Clear()
        Try
            For Each pie In PIEDevice.EnumeratePIE().Where(Function(d) TypesByPid.ContainsKey(d.Pid) AndAlso d.HidUsagePage = &HC AndAlso d.WriteLength = 36)
                Dim type As XKeysDeviceTypeEnum = XKeyTypeFromPID(pie.Pid)
                Dim device As New XKeysDevice With {
                    .DeviceHandle = pie.Pid,
                    .DeviceReference = DeviceBase.DeviceBaseIndexXKeys + Devices.Count,
                    .XKeysDeviceType = type,
                    .Description = $"X-keys {type}",
                    .Availability = AvailabilityEnum.Disabled}
                ' Every unit has fixed inputs; the GPIO unit's lines 5 to 16 are outputs until
                ' configured otherwise.
                Dim inputCount As Integer = If(type = XKeysDeviceTypeEnum.XK3, 3, If(type = XKeysDeviceTypeEnum.XK12, 12, 4))
                Dim lineCount As Integer = If(type = XKeysDeviceTypeEnum.GPIO, 16, inputCount)
                For index As Integer = 1 To lineCount
                    Dim isInput As Boolean = index <= inputCount
                    device.Lines.Add(New Line With {
                        .LineIndex = index,
                        .LineType = If(isInput, HardwareLineTypeEnum.Input, HardwareLineTypeEnum.Output),
                        .Description = If(isInput, "Input Line ", "Output Line ") & index,
                        .Color = If(isInput, Drawing.Color.Green, Drawing.Color.Blue).ToArgb,
                        .Available = True})
                Next
                device.InputLineCount = inputCount
                device.OutputLineCount = lineCount - inputCount
                Devices.Add(device)
            Next
        Catch ex As Exception
            ___BRDebug.Append("Error enumerating X-keys devices: " & ex.Message)
        End Try
    End Sub
End Class
