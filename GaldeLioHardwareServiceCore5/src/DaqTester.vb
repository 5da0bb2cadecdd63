' Probes whether the Automation.BDaq driver library can be loaded, and wraps its digital input and
' output controls for a hardware service. QueryDevices asks the driver to enumerate boards and
' builds device objects whose input lines are numbered first and output lines after them.
' InitialiseDevices then opens one InstantDiCtrl and one InstantDoCtrl per device handle into two
' shared 1000-slot arrays. Read, Write and the presence checks index those same arrays by handle,
' so they only find devices that InitialiseDevices has filled. TerminateDevices cleans up and
' disposes whatever initialised controls the arrays hold.
Imports Automation.BDaq


Friend Class DaqTester
    ''' <summary>
    ''' Looks for Automation.BDaq.dll in the Windows system32 folder, then SysWOW64, then the folder
    ''' of the running assembly. It loads the first copy found by path through reflection and
    ''' reports True only if that copy can create an InstantDiCtrl instance.
    ''' </summary>
    Friend Shared Function IsDaqAvailable() As Boolean

        ___BRDebug.EnterMethod()
        Dim Found As Boolean = False

        Dim windir As String = Environment.GetEnvironmentVariable("WINDIR")
        Dim candidates As New List(Of String)
        candidates.Add((IO.Path.Combine(windir, "system32\")))
        candidates.Add((IO.Path.Combine(windir, "SysWOW64\")))
        candidates.Add((IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)))

        For Each folder As String In candidates
            Dim daqFile As String = IO.Path.Combine(folder, "Automation.BDaq.dll")
            If (My.Computer.FileSystem.FileExists(daqFile)) Then
                Try
                    ' An exception from loading or creating is logged, and the loop moves on to
                    ' the next candidate folder.
                    Dim instance As Object = System.Reflection.Assembly.LoadFile(daqFile).CreateInstance("Automation.BDaq.InstantDiCtrl")

                    If Not instance Is Nothing Then
                        Found = True
                        ' The probe instance is disposed at once; only the fact that it could be
                        ' created matters.
                        DirectCast(instance, IDisposable).Dispose()
                    End If
                    ' Leaves after the first file that loaded, even when CreateInstance returned
                    ' Nothing, so later folders are tried only after an exception.
                    Exit For
                Catch ex As Exception
                    ___BRDebug.Append(String.Format("Failed to test DAQ : {0}", ex.Message), DebugMode.Normal, DebugIndent.None)
                End Try
            End If
        Next
        ___BRDebug.ExitMethod()
        Return Found
    End Function
End Class

Public Class DaqNaviDevices

    ''' <summary>
    ''' Slots are indexed directly by the driver's device number, 0 to 999. An empty slot, or a
    ''' control that is not Initialized, makes the device count as missing.
    ''' </summary>
    Shared mInputDevices(999) As InstantDiCtrl
    Shared mOutputDevices(999) As InstantDoCtrl

    ''' <summary>
    ''' Binds a temporary output control to the device's handle, reads the board identity and
    ''' version properties, and returns them as five text lines. The control is cleaned up before
    ''' the Using block disposes it.
    ''' </summary>
    Public Shared Function GetDeviceInfo(device As DAQNaviDevice) As String

        Dim sb As New Text.StringBuilder("")
        Dim Result As String = ""
        Try

            Using moCtrl As New InstantDoCtrl()
                ' select the device according to the SelectedDevice property
                Dim deviceInfo As New DeviceInformation()
                deviceInfo.DeviceNumber = device.DeviceHandle
                moCtrl.SelectedDevice = deviceInfo

                sb.AppendLine($"Board Id: {moCtrl.BoardId}")
                sb.AppendLine($"Board Version: {moCtrl.BoardVersion}")
                sb.AppendLine($"DLL Version: {moCtrl.DllVersion}")
                sb.AppendLine($"Driver Version: {moCtrl.DriverVersion}")
                sb.AppendLine($"Location: {moCtrl.Location}")
                Result = sb.ToString()

                ' if the device is a Motion device, this function only releases resource for this class.
                ' if the device is a DAQ device, operation system resource and driver resource are also released.
                ' And if other classes were instanced to control this device, cleanup it before you clean this device up
                ' or you would get fault result caused by the resource have been released. 
                moCtrl.Cleanup()
            End Using

        Catch ex As Exception
            ' Rethrows the original exception unchanged, so the method returns only after the text
            ' has been built.
            Throw
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Returns Enabled only when the handle lies in 0..999, its slot holds a control, and that
    ''' control is Initialized. Any failed check gives Missing, and Disabled is never returned. For
    ''' example, handle 1000 gives Missing before the array is touched.
    ''' </summary>
    Friend Shared Function GetInputDevicePresent(ByRef DeviceNumber As Integer) As AvailabilityEnum
        Dim result = AvailabilityEnum.Enabled

        If DeviceNumber < 0 OrElse DeviceNumber > mInputDevices.GetUpperBound(0) Then
            Return AvailabilityEnum.Missing
        End If

        If mInputDevices(DeviceNumber) Is Nothing Then
            Return AvailabilityEnum.Missing
        End If

        If Not mInputDevices(DeviceNumber).Initialized Then
            Return AvailabilityEnum.Missing
        End If

        Return result
    End Function

    ''' <summary>
    ''' Makes the same three checks as GetInputDevicePresent against the output array, but returns a
    ''' Boolean.
    ''' </summary>
    Friend Shared Function GetOutputDevicePresent(ByRef DeviceNumber As Integer) As Boolean
        Dim result As Boolean = True

        If DeviceNumber < 0 OrElse DeviceNumber > mOutputDevices.GetUpperBound(0) Then
            Return False
        End If

        If mOutputDevices(DeviceNumber) Is Nothing Then
            Return False
        End If

        If Not mOutputDevices(DeviceNumber).Initialized Then
            Return False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Fills Data from the port through the input control stored for the handle, and returns the
    ''' driver's error code. Any exception, including one from an out-of-range handle or an empty
    ''' slot, becomes ErrorUndefined without being logged.
    ''' </summary>
    Friend Shared Function Read(ByRef DeviceHandle As Integer, ByRef PortNumber As Integer, ByRef Data As Byte) As Integer
        Try
            Read = mInputDevices(DeviceHandle).Read(PortNumber, Data)
        Catch ex As Exception
            Return Automation.BDaq.ErrorCode.ErrorUndefined
        End Try
    End Function

    ''' <summary>
    ''' Nonzero driver codes are logged but still returned to the caller. Exceptions are logged with
    ''' their HResult as eight hex digits and mapped to ErrorUndefined.
    ''' </summary>
    Friend Shared Function Write(ByRef DeviceHandle As Integer, ByRef PortNumber As Integer, ByRef Data As Byte) As Integer
        Try
            Dim error_result As Integer = mOutputDevices(DeviceHandle).Write(PortNumber, Data)
            If (error_result <> 0) Then
                ___BRDebug.Append($"Failed to write to DAQ Device {DeviceHandle} port {PortNumber} byte {Data} : " & error_result, DebugMode.Normal, DebugIndent.None)
            End If
            Return error_result
        Catch ex As Exception
            ___BRDebug.Append($"Failed to write to DAQ Device {DeviceHandle} port {PortNumber} byte {Data} : 0x{ex.HResult.ToString("X8")} {ex.Message}", DebugMode.Normal, DebugIndent.None)
            Return Automation.BDaq.ErrorCode.ErrorUndefined
        End Try
    End Function


    ''' <summary>
    ''' Builds the device list from the driver enumeration callback, which appends to the captured
    ''' hardwareDevices list and counters. An exception during enumeration is logged, and the
    ''' devices gathered so far are still returned.
    ''' </summary>
    Friend Function QueryDevices() As List(Of DeviceBase)
        Dim enumerateCounter As Integer = 0

        Dim foundCounter As Integer = 0
        Dim deviceNew As DAQNaviDevice
        Dim hardwareDevices As New List(Of DeviceBase)

        ' Create the delegate
        Try
            Dim onEnumDevice = New BDaqEnumerator.EnumDeviceDelegate(
                Function(args As BDaqEnumerator.EnumDeviceArgs) As Boolean

                    ' Once 1000 devices have been counted, the callback returns False without
                    ' adding any more, which caps the list at 1000.
                    If enumerateCounter = 1000 Then Return False

                    deviceNew = New DAQNaviDevice
                    deviceNew.Description = args.Description
                    deviceNew.DeviceHandle = args.DeviceNumber
                    ' DeviceReference is the position in the returned list, starting at 0, while
                    ' DeviceHandle is the driver's device number; the two can differ.
                    deviceNew.DeviceReference = foundCounter

                    Dim deviceInputCtrl As New InstantDiCtrl()
                    Dim selectedDevice = New DeviceInformation()
                    selectedDevice.DeviceNumber = args.DeviceNumber
                    deviceInputCtrl.SelectedDevice = selectedDevice
                    ' Each port carries 8 lines, so a board with 2 input ports gets InputLineCount
                    ' 16. The probe control is cleaned up as soon as the count has been read.
                    deviceNew.InputLineCount = deviceInputCtrl.PortCount * 8
                    deviceNew.ExtraInputLineCount = 0
                    deviceInputCtrl.Cleanup()

                    ' Input lines are numbered from 1, are green, and are marked active-low.
                    For lineCounter = 1 To deviceNew.InputLineCount
                        Dim LineNew As New Line
                        LineNew.LineType = HardwareLineTypeEnum.Input
                        LineNew.LineIndex = lineCounter
                        LineNew.Description = "Input Line " & lineCounter
                        LineNew.Color = Drawing.Color.Green.ToArgb
                        LineNew.ActiveLow = True

                        deviceNew.Lines.Add(LineNew)
                    Next

                    Dim deviceOutputCtrl As New InstantDoCtrl()
                    selectedDevice = New DeviceInformation()
                    selectedDevice.DeviceNumber = args.DeviceNumber
                    deviceOutputCtrl.SelectedDevice = selectedDevice
                    deviceNew.OutputLineCount = deviceOutputCtrl.PortCount * 8
                    deviceNew.ExtraOutputLineCount = 0
                    deviceOutputCtrl.Cleanup()

                    ' Output numbering continues after the inputs. With 16 input lines and 2
                    ' output ports, outputs get indices 17 to 32, so each LineIndex is unique on
                    ' the device.
                    For LineCounter = deviceNew.InputLineCount + 1 To deviceNew.InputLineCount + deviceNew.OutputLineCount
                        Dim LineNew As New Line
                        LineNew.LineType = HardwareLineTypeEnum.Output
                        LineNew.LineIndex = LineCounter
                        LineNew.Description = "Output Line " & LineCounter
                        LineNew.Color = Drawing.Color.Blue.ToArgb
                        deviceNew.Lines.Add(LineNew)
                    Next

                    Dim foundMsg As String = "Found DAQ device " & deviceNew.Description
                    ___BRDebug.Append(foundMsg, DebugMode.Normal, DebugIndent.None)

                    ' Every enumerated device starts Disabled; nothing in this method enables it.
                    deviceNew.Availability = AvailabilityEnum.Disabled
                    hardwareDevices.Add(deviceNew)
                    foundCounter = foundCounter + 1
                    enumerateCounter = enumerateCounter + 1
                    Return True
                End Function)
            Dim Msg As String = "Enumerating DAQ devices"
            ___BRDebug.Append(Msg, DebugMode.Normal, DebugIndent.None)

            ' The driver calls the delegate once per device it finds, and the results accumulate
            ' in this method's locals.
            BDaqEnumerator.EnumerateDevices(onEnumDevice)
        Catch ex As Exception
            Dim Msg As String = "Error enumerating DAQ devices : " & ex.Message
            ___BRDebug.Append(Msg, DebugMode.Normal, DebugIndent.None)
        End Try


        Return hardwareDevices
    End Function

    ''' <summary>
    ''' For each AdvantechDAQNavi entry among the first 1000, replaces the handle's input and output
    ''' controls with new ones opened in ModeWriteWithReset on module 0. A failure on one device is
    ''' logged to both logs and does not stop the loop. The new control stays in its slot even when
    ''' selection fails, so the presence checks then rely on its Initialized flag. The method
    ''' returns False only when an exception escapes the per-device handlers.
    ''' </summary>
    Friend Shared Function InitialiseDevices(ByRef hardwareDevs As DeviceBase()) As Boolean

        Try
            For lngCounter As Integer = 0 To 999
                If lngCounter > hardwareDevs.Count - 1 Then
                    Exit For
                End If

                Dim daqDevice As DeviceBase = hardwareDevs(lngCounter)

                If Not daqDevice Is Nothing AndAlso daqDevice.Type = HardwareDeviceTypeEnum.AdvantechDAQNavi Then

                    Dim Msg As String = "Initialising DAQ device " & daqDevice.DeviceHandle
                    ___BRDebug.Append(Msg, DebugMode.Normal, DebugIndent.None)

                    ' An existing initialised control is cleaned up before it is replaced; an
                    ' uninitialised one is simply overwritten.
                    If Not mInputDevices(daqDevice.DeviceHandle) Is Nothing Then
                        If mInputDevices(daqDevice.DeviceHandle).Initialized Then
                            mInputDevices(daqDevice.DeviceHandle).Cleanup()
                            mInputDevices(daqDevice.DeviceHandle) = Nothing
                        End If
                    End If

                    mInputDevices(daqDevice.DeviceHandle) = New InstantDiCtrl

                    Dim info As New DeviceInformation()
                    Try
                        info.DeviceNumber = daqDevice.DeviceHandle
                        info.DeviceMode = Automation.BDaq.AccessMode.ModeWriteWithReset
                        info.ModuleIndex = 0
                        mInputDevices(daqDevice.DeviceHandle).SelectedDevice = info
                        HardwareServer.Instance.AddServerLogEntry(Nothing, $"Opened DAQNavi device {info.DeviceNumber} {info.Description} for input", HardwareServerLogEntry.StatusEnum.OK)
                        Msg = "Input Device is: " & mInputDevices(daqDevice.DeviceHandle).SelectedDevice.Description
                        ___BRDebug.Append(Msg, DebugMode.Normal, DebugIndent.None)
                    Catch ex As Exception
                        HardwareServer.Instance.AddServerLogEntry(Nothing, $"Failed to open DAQNavi device {info.DeviceNumber} {info.Description} for input: {ex.Message}", HardwareServerLogEntry.StatusEnum.[Error])
                        ' The message gives the list position lngCounter, not the device handle.
                        Msg = "Error initialising DAQ input device " & lngCounter & " : " & ex.Message
                        ___BRDebug.Append(Msg, DebugMode.Normal, DebugIndent.None)
                    End Try


                    If Not mOutputDevices(daqDevice.DeviceHandle) Is Nothing Then
                        If mOutputDevices(daqDevice.DeviceHandle).Initialized Then
                            mOutputDevices(daqDevice.DeviceHandle).Cleanup()
                            mOutputDevices(daqDevice.DeviceHandle) = Nothing
                        End If
                    End If

                    mOutputDevices(daqDevice.DeviceHandle) = New InstantDoCtrl

                    Try
                        ' A fresh DeviceInformation is used, so the output selection shares no
                        ' object with the input one.
                        info = New DeviceInformation()
                        info.DeviceNumber = daqDevice.DeviceHandle
                        info.DeviceMode = Automation.BDaq.AccessMode.ModeWriteWithReset
                        info.ModuleIndex = 0
                        mOutputDevices(daqDevice.DeviceHandle).SelectedDevice = info
                        HardwareServer.Instance.AddServerLogEntry(Nothing, $"Opened DAQNavi device {info.DeviceNumber} {info.Description} for output", HardwareServerLogEntry.StatusEnum.OK)
                        Msg = "Output Device is: " & mOutputDevices(daqDevice.DeviceHandle).SelectedDevice.Description
                        ___BRDebug.Append(Msg, DebugMode.Normal, DebugIndent.None)
                    Catch ex As Exception
                        HardwareServer.Instance.AddServerLogEntry(Nothing, $"Failed to open DAQNavi device {info.DeviceNumber} {info.Description} for output: {ex.Message}", HardwareServerLogEntry.StatusEnum.[Error])
                        Msg = "Error initialising DAQ output device " & lngCounter & " : " & ex.Message
                        ___BRDebug.Append(Msg, DebugMode.Normal, DebugIndent.None)
                    End Try

                End If
            Next

            Return True
        Catch ex As Exception
            Dim Msg As String = "Error initialising DAQ devices: " & ex.Message
            ___BRDebug.Append(Msg, DebugMode.Normal, DebugIndent.None)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks all 1000 slots and cleans up, then disposes, every Initialized control. Each call has
    ''' its own handler, so one failure skips neither the other call nor later slots. The slots are
    ''' not cleared afterwards.
    ''' </summary>
    Friend Shared Function TerminateDevices() As Boolean

        Try
            Dim lngCounter As Integer
            For lngCounter = 0 To 999
                If Not mInputDevices(lngCounter) Is Nothing Then
                    If mInputDevices(lngCounter).Initialized Then
                        Try
                            mInputDevices(lngCounter).Cleanup()
                        Catch ex As Exception
                        End Try

                        Try
                            mInputDevices(lngCounter).Dispose()
                        Catch ex As Exception
                        End Try
                    End If
                End If

                If Not mOutputDevices(lngCounter) Is Nothing Then
                    If mOutputDevices(lngCounter).Initialized Then
                        Try
                            mOutputDevices(lngCounter).Cleanup()
                        Catch ex As Exception
                        End Try

                        Try
                            mOutputDevices(lngCounter).Dispose()
                        Catch ex As Exception
                        End Try
                    End If
                End If

            Next
            Dim Msg As String = "DAQ Devices terminated"
            ___BRDebug.Append(Msg, DebugMode.Normal, DebugIndent.None)
            Return True
        Catch ex As Exception
            Dim Msg As String = "Error terminating DAQ devices: " & ex.Message
            ___BRDebug.Append(Msg, DebugMode.Normal, DebugIndent.None)
            Return False
        End Try
    End Function

End Class
