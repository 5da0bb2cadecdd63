' Drives a 24-line digital I/O device through the ad_* library calls. Its lines are modelled as 16
' input Line objects (indices 1 to 16) and 8 output Line objects (indices 17 to 24). Open must run
' first: it creates the per-port write cache, opens the device handle, sets each of the three
' 8-bit ports to input or output from the type of that port's first line, and takes an initial
' reading. ReadInputs and ReadOutputs split one 24-bit ReadAll word back into lines, and
' WriteOutputs packs line states into one byte per port. Every change passes through
' ChangeLineState, whose saved WasOn/PreviousState values drive GetEvents until the Reset methods
' sync them.
Imports GaldeLio.Common5
Imports System.Collections.Specialized
Imports System.IO
Imports System.Runtime.Serialization

Imports GaldeLio.HardwareServiceCore5.LIBAD4.LIBAD

<DataContract()> <DebuggerDisplay("DeviceIdOrSerial:{DeviceIdOrSerial}")>
Public Class BmcmUsbPioDevice
    Inherits DeviceBase

    ''' <summary>
    ''' Direction values passed to ad_set_line_direction in Open: OUTPUT for a port whose first line
    ''' is an output, INPUT for a port whose first line is an input.
    ''' </summary>
    Private Const OUTPUT As UInt32 = 0
    Private Const INPUT As UInt32 = &HFFFF

    ''' <summary>
    ''' Builds the fixed layout that every read and write loop relies on: a line's index equals
    ''' port*8 + bit + 1. Inputs take indices 1 to 16 (ports 1 and 2), and outputs continue at 17 to
    ''' 24 (port 3).
    ''' </summary>
    Sub New()
        Description = "BMCM USB-PIO Device"
        InputLineCount = 16
        ExtraInputLineCount = 0
        OutputLineCount = 8
        ExtraOutputLineCount = 0
        Dim l As Line
        For i As Integer = 1 To InputLineCount
            l = New Line()
            With l
                .LineType = HardwareLineTypeEnum.Input
                .ActiveLow = False
                .Available = True
                .Color = Drawing.Color.MediumSeaGreen.ToArgb
                .Description = "Input Line " & i
                .LineIndex = i
            End With
            Lines.Add(l)
        Next

        For i As Integer = InputLineCount + 1 To InputLineCount + OutputLineCount
            l = New Line()
            With l
                .LineType = HardwareLineTypeEnum.Output
                .ActiveLow = False
                .Available = True
                .Color = Drawing.Color.CornflowerBlue.ToArgb
                .Description = "Output Line " & i
                .LineIndex = i
            End With
            Lines.Add(l)
        Next
    End Sub

    Private _DeviceIdOrSerial As String
    <DataMember()> Public Property DeviceIdOrSerial As String
        Get
            Return _DeviceIdOrSerial
        End Get
        Set(value As String)
            _DeviceIdOrSerial = value
        End Set
    End Property

    ''' <summary>
    ''' Handle returned by ad_open, where -1 means the open failed; every ad_* call in this class
    ''' uses it, so it is meaningful only after a successful Open.
    ''' </summary>
    Private _deviceHandle As Integer

    ''' <summary>
    ''' Packs the three ports into one integer: port 1 in bits 0-7, port 2 in bits 8-15 and port 3
    ''' in bits 16-23. For example, port values 5, 1 and 128 give 5 + 256 + 8388608 = &amp;H800105.
    ''' If a read throws, the error is logged and the sum of the ports already read is returned.
    ''' </summary>
    Public Function ReadAll() As Integer
        Dim result As Integer
        Dim value As UInteger
        Try
            For port As Integer = 1 To 3
                ' The port number is ORed into the channel argument with the same fixed high bits
                ' that Open and WritePort use.
                ad_discrete_in(_deviceHandle, &H3000000 Or port, 0, value)
                Select Case port
                    Case 1
                        result = CInt(result + value)
                    Case 2
                        result = CInt(result + (value << 8))
                    Case 3
                        result = CInt(result + (value << 16))
                End Select
            Next
        Catch ex As Exception
            Logger?.Error(ex, "Failed to read all line states: {Exception}")
        End Try
        Return result
    End Function

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.BmcmUsbPio
        End Get
    End Property

    ''' <summary>
    ''' Releases the handle obtained in Open and logs the closure.
    ''' </summary>
    Public Overrides Sub Close()
        ad_close(_deviceHandle)
        Logger?.Information("Device Closed")
    End Sub

    Public Overrides Function Open(logDir As String) As Boolean
        ' Logging is set up first so that failures further down can be written to the device log,
        ' whose name comes from Description.
        InitLog(Path.Combine(logDir, SanitiseFilename(Description, "") &
                                           ".log"))
        Dim res As Boolean = False
        Me.CanFlash = True
        CanPulse = True
        ' Recreated on every Open, so WriteOutputs needs Open to have run, and its first pass
        ' after Open writes every port.
        mLastPortValue = New Dictionary(Of Integer, Integer)
        Try
            _deviceHandle = ad_open($"usb-pio:{DeviceIdOrSerial}")
            ' ad_open returns -1 on failure; errno then holds the library error shown in the
            ' server log and the device log.
            res = _deviceHandle <> -1
            If Not res Then
                HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device failed to open: Error {errno}", HardwareServerLogEntry.StatusEnum.Error)
                BRDebug.Append($"Failed to open BMCM USB-PIO Device with ID '{DeviceIdOrSerial}'", DebugMode.Normal, DebugIndent.None)
                Logger?.Error("Failed to open: {Error}", errno)
            End If
        Catch ex As Exception
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device failed to open: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            BRDebug.Append($"Failed to open BMCM USB-PIO Device with ID '{DeviceIdOrSerial}' : {ex.Message}", DebugMode.Normal, DebugIndent.None)
            Logger?.Error(ex, "Failed to open: {Exception}")
        End Try
        If res Then
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")
            Try
                'The USB-PIO has 3 programmable ports, set the lines connected to 1,9 and 17 accordingly
                'to match the device configuration
                For i As Integer = 1 To 3
                    Dim l As Line = Nothing
                    Select Case i
                        Case 1
                            l = Lines.Where(Function(aLine) aLine.LineIndex = 1).FirstOrDefault
                        Case 2
                            l = Lines.Where(Function(aLine) aLine.LineIndex = 9).FirstOrDefault 'select the the respective line
                        Case 3
                            l = Lines.Where(Function(aLine) aLine.LineIndex = 17).FirstOrDefault 'select the the respective line
                    End Select
                    ' A port's direction is taken from its first line, so all eight lines of a
                    ' port share one direction. With the constructor's layout, ports 1 and 2
                    ' become inputs and port 3 an output.
                    If l.LineType = HardwareLineTypeEnum.Input Then
                        ad_set_line_direction(_deviceHandle, &H3000000 Or i, INPUT)
                    ElseIf l.LineType = HardwareLineTypeEnum.Output Then
                        ad_set_line_direction(_deviceHandle, &H3000000 Or i, OUTPUT)
                    End If
                Next
                ' The initial reads align the Line objects with the hardware. An exception here or
                ' while setting directions makes Open return False.
                ReadInputs()
                ReadOutputs()
            Catch ex As Exception
                HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Failed to set line directions: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
                BRDebug.Append($"Failed to set line directions on BMCM USB-PIO Device with ID '{DeviceIdOrSerial}' : {ex.Message}", DebugMode.Normal, DebugIndent.None)
                Logger?.Error(ex, "Error setting line directions: {Exception}")
                res = False
            End Try
        End If

        Return res
    End Function

    ''' <summary>
    ''' Produces the additionalParameters element that SetAdditionalParametersXml reads back; the
    ''' only value it carries is deviceIdOrSerial.
    ''' </summary>
    Public Overrides Function GetAdditionalParametersXml() As System.Xml.Linq.XElement
        Dim xmlOut As XElement

        xmlOut = New XElement(XName.Get("additionalParameters", ""))
        xmlOut.Add("")

        xmlOut.Add(New XElement(XName.Get("deviceIdOrSerial", ""), DeviceIdOrSerial))

        Return xmlOut
    End Function

    Public Overrides Function SetAdditionalParametersXml(node As System.Xml.Linq.XElement) As Boolean
        If (node Is Nothing) Then
            Return False
        End If

        Dim res As Boolean
        ' EnterMethod and ExitMethod form a pair; because the catch swallows exceptions,
        ' ExitMethod is reached on failure too.
        EnterMethod()

        Try
            ' If no deviceIdOrSerial element exists, ElementAtOrDefault yields Nothing and reading
            ' Value throws. The catch then returns False and the previous ID is kept.
            DeviceIdOrSerial = If(node.Descendants(XName.Get("deviceIdOrSerial", "")).ElementAtOrDefault(0).Value, "")
            res = True

        Catch ex As Exception
            res = False

        End Try

        ExitMethod()
        Return res
    End Function

    ''' <summary>
    ''' Writes one byte to port 1 to 3. Errors are logged and returned as False rather than thrown,
    ''' and WriteOutputs does not check that result.
    ''' </summary>
    Public Function WritePort(port As Integer, data As Byte) As Boolean
        Try
            ad_discrete_out(_deviceHandle, &H3000000 Or port, 0, data)
            Return True
        Catch ex As Exception
            BRDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            Logger?.Error(ex, "Failed to write data {data} to Port {Port}", data, port)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A line yields an event when ChangeLineState has moved IsOn or State away from the saved
    ''' WasOn/PreviousState. The same event is reported on every call until ResetInputLineStates or
    ''' ResetOutputLineStates copies the current values back.
    ''' </summary>
    Public Overrides Function GetEvents() As List(Of HardwareEvent)
        Dim list As New List(Of HardwareEvent)
        For Each l In Lines.Select(Function(aLine) aLine)
            If l.IsOn <> l.WasOn Or l.State <> l.PreviousState Then
                list.Add(New HardwareEvent(Me, l, ServerInfo))
            End If
        Next

        Return list

    End Function

    ''' <summary>
    ''' Marks the current input states as seen, so GetEvents stops reporting them.
    ''' </summary>
    Protected Friend Overrides Sub ResetInputLineStates()
        For Each l In Lines.Where(Function(i) i.LineType = HardwareLineTypeEnum.Input)
            l.WasOn = l.IsOn
            l.PreviousState = l.State
        Next
    End Sub

    Protected Friend Overrides Sub ResetOutputLineStates()
        For Each l In Lines.Where(Function(i) i.LineType = HardwareLineTypeEnum.Output)
            l.WasOn = l.IsOn
            l.PreviousState = l.State
        Next
    End Sub

    Public Overrides Sub ReadInputs()

        If Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Input).FirstOrDefault Is Nothing Then Exit Sub

        Dim result As Integer = ReadAll()
        Dim res As BitVector32
        Dim portVal As Integer
        Dim pos As Integer

        For index As Integer = 0 To 2
            Select Case index
                Case 0
                    portVal = result And &HFF   ' /* ... Take out the data for port A */
                Case 1
                    portVal = (result And &HFF00) >> 8 ' /* ... Take out the data for port B */
                Case 2
                    portVal = (result And &HFF0000) >> 16 ' /* ... Take out the data for port C */
            End Select

            res = New BitVector32(portVal)

            For lineNr As Integer = 0 To 7
                pos = index * 8 + lineNr + 1
                Dim l As Line = Lines.Where(Function(line) line.LineType = HardwareLineTypeEnum.Input AndAlso line.LineIndex = pos).FirstOrDefault
                If l IsNot Nothing Then
                    Dim nowIsOn As Boolean = res.Item(CInt(2 ^ lineNr))
                    ' ActiveLow inverts the logical state, so a low pin reports Set.
                    If l.ActiveLow Then
                        nowIsOn = Not nowIsOn
                    End If
                    Dim newState As HardwareLineStateEnum = If(nowIsOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)
                    ChangeLineState(l, nowIsOn, newState)

                End If

            Next
        Next

    End Sub

    Public Sub ReadOutputs()

        If Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Output).FirstOrDefault Is Nothing Then Exit Sub

        Dim result As Integer = ReadAll()
        Dim res As BitVector32
        Dim portVal As Integer
        Dim pos As Integer

        For index As Integer = 0 To 2
            Select Case index
                Case 0
                    portVal = result And &HFF   ' /* ... Take out the data for port A */
                Case 1
                    portVal = (result And &HFF00) >> 8  ' /* ... Take out the data for port B */
                Case 2
                    portVal = (result And &HFF0000) >> 16 ' /* ... Take out the data for port C */
            End Select

            res = New BitVector32(portVal)

            For lineNr As Integer = 0 To 7
                pos = index * 8 + lineNr + 1
                Dim l As Line = Lines.Where(Function(line) line.LineType = HardwareLineTypeEnum.Output AndAlso line.LineIndex = pos).FirstOrDefault
                If l IsNot Nothing Then
                    Dim nowIsOn As Boolean = res.Item(CInt(2 ^ lineNr))
                    If l.ActiveLow Then
                        nowIsOn = Not nowIsOn
                    End If
                    Dim newState As HardwareLineStateEnum = If(nowIsOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)
                    'ChangeLineState will validate the state and will take in to account flashing etc
                    ChangeLineState(l, nowIsOn, newState)
                End If
            Next
        Next
    End Sub

    Public Overrides Sub WriteOutputs()
        Dim nowIsOn As Boolean
        Dim newState As HardwareLineStateEnum
        Dim portRes As Integer
        For portNr As Integer = 1 To 3     'USB-PIO has 3 ports
            portRes = 0
            For lineNr As Integer = 0 To 7  'USB-Pio has 8 lines per port
                'find the Line 
                For Each l In Lines.Where(Function(line) line.LineType = HardwareLineTypeEnum.Output AndAlso line.State <> HardwareLineStateEnum.Invalid)
                    If (l.LineIndex - 1) = ((portNr - 1) * 8 + lineNr) Then
                        nowIsOn = False
                        Select Case l.State
                            Case HardwareLineStateEnum.Clear
                                nowIsOn = False
                                newState = HardwareLineStateEnum.Clear
                            Case HardwareLineStateEnum.Flash
                                ' Flashing lines all follow the shared FlashingNowOn value, so
                                ' they switch together.
                                nowIsOn = FlashingNowOn
                                newState = HardwareLineStateEnum.Flash
                            Case HardwareLineStateEnum.Pulse
                                ' An expired pulse has its timing reset and becomes Clear here;
                                ' until PulseEnd passes, the line is driven on.
                                Dim time As Long = Date.Now.Ticks
                                If l.PulseEnd.Ticks - time <= 0 Then
                                    l.PulseDuration = TimeSpan.Zero
                                    l.PulseEnd = DateTime.MinValue
                                    newState = HardwareLineStateEnum.Clear
                                    nowIsOn = False
                                Else
                                    nowIsOn = True
                                    newState = HardwareLineStateEnum.Pulse
                                End If
                            Case HardwareLineStateEnum.Set
                                nowIsOn = True
                                newState = HardwareLineStateEnum.Set
                        End Select
                        ' ActiveLow inverts the pin: an active-low line that is on leaves its bit
                        ' 0, and one that is off sets its bit.
                        If nowIsOn Then
                            If Not l.ActiveLow Then
                                portRes = portRes Or (2 ^ lineNr)
                            End If
                        Else
                            If l.ActiveLow Then
                                portRes = portRes Or (2 ^ lineNr)
                            End If
                        End If
                        ' Records the computed state on the line; this can turn an expired Pulse
                        ' into Clear and so produce an event.
                        ChangeLineState(l, nowIsOn, newState)

                        ' Only the first matching line sets the bit for this position.
                        Exit For
                    End If
                Next
            Next
            'Write the current port value if it has changed
            If Not mLastPortValue.ContainsKey(portNr - 1) Then mLastPortValue.Add(portNr - 1, -1)
            ' The cache is keyed by port number minus one and seeded with -1, which no byte
            ' equals. Each port is therefore written the first time and afterwards only when its
            ' byte changes.
            If portRes <> mLastPortValue(portNr - 1) Then
                WritePort(portNr, CByte(portRes))
            End If
            mLastPortValue(portNr - 1) = portRes
        Next
    End Sub

    ''' <summary>
    ''' Last byte written for each port, keyed 0 to 2; created in Open.
    ''' </summary>
    Private mLastPortValue As Dictionary(Of Integer, Integer)


    ''' <summary>
    ''' Updates the line only when the on flag or the state differs, first saving the old values in
    ''' WasOn and PreviousState for GetEvents. It returns True only when something changed.
    ''' Comparing IsOn as well as State lets a Flash line record each on/off change while its State
    ''' stays Flash.
    ''' </summary>
    Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean

        Dim res As Boolean = False

        If theLine Is Nothing = False Then

            With theLine

                If nowIsOn <> .IsOn Or newState <> .State Then          'NB we must test on change in "on" state for flashing...otherwise, we would take forever to get ON on
                    .WasOn = .IsOn
                    .PreviousState = .State
                    .IsOn = nowIsOn
                    .State = newState
                    res = True
                    Logger?.Information("Line {Line} changed to {State}", .LineIndex, .State)
                End If
            End With
        End If

        Return res
    End Function

    ''' <summary>
    ''' Clears Pulse lines whose PulseEnd has passed in the line model only; the pin follows on the
    ''' next WriteOutputs, which then sees State Clear.
    ''' </summary>
    Public Overrides Sub TurnOffPulses()
        For Each l In Lines
            If l.State = HardwareLineStateEnum.Pulse AndAlso l.PulseEnd < Now Then
                ChangeLineState(l, False, HardwareLineStateEnum.Clear)
            End If
        Next

    End Sub
End Class
