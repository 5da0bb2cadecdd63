Imports System.IO.Ports
Imports System.Runtime.Serialization
Imports System.Xml.Linq
Imports GaldeLio.Common5

<DataContract()>
<DebuggerDisplay("Port:{PortName}")>
Public Class RS232Device
    Inherits DeviceBase

    <DataMember()>
    Public Property PortName As String
    <IgnoreDataMember()>
    Private mLastPortValue As Integer
    Private WithEvents mSerialPort As SerialPort
    ''' <summary>
    ''' Collects received text across DataReceived events until a full CR-terminated message is
    ''' present.
    ''' </summary>
    Private mBuffer As String = String.Empty

    Public Sub New()
        Me.Description = "Serial Device"
        Me.PortName = String.Empty
        Me.InputLineCount = 4
        Me.ExtraInputLineCount = 0
        Me.OutputLineCount = 4
        Me.ExtraOutputLineCount = 0

        For lineIndex = 1 To Me.InputLineCount
            Dim line As New Line
            line.LineType = HardwareLineTypeEnum.Input
            line.ActiveLow = False
            line.Available = True
            With line
                .Color = System.Drawing.Color.MediumSeaGreen.ToArgb()

                .Description = "Input Line " & lineIndex
                .LineIndex = lineIndex
            End With
            Me.Lines.Add(line)
        Next lineIndex
        For lineIndex = Me.InputLineCount + 1 To Me.InputLineCount + Me.OutputLineCount
            Dim line As New Line
            line.LineType = HardwareLineTypeEnum.Output
            line.ActiveLow = False
            line.Available = True
            With line
                .Color = System.Drawing.Color.CornflowerBlue.ToArgb()
                .Description = "Output Line " & lineIndex
                .LineIndex = lineIndex
            End With
            Me.Lines.Add(line)
        Next lineIndex
    End Sub

    ''' <summary>
    ''' Returns True once the port is open and the !C command has been passed to Write; any
    ''' exception during setup goes to the server log, the device log and the trace, and the method
    ''' returns False.
    ''' </summary>
    Public Overrides Function Open(ByVal logDir As String) As Boolean
        ' The log file name comes from Description, so Description must be set before Open.
        Me.InitLog(System.IO.Path.Combine(logDir, SanitiseFilename(Description) & ".log"))
        EnterMethod()
        Me.CanFlash = True
        Me.CanPulse = True
        Try
            Me.mSerialPort = New SerialPort
            With Me.mSerialPort
                ' A threshold of 1 raises DataReceived as bytes arrive, so messages come in pieces
                ' and are joined in mBuffer.
                .ReceivedBytesThreshold = 1
                .BaudRate = 1200
                .Parity = Parity.None
                .DataBits = 8
                .StopBits = System.IO.Ports.StopBits.One
                .ReadBufferSize = 1024
                .WriteBufferSize = 512
            End With
            Me.mSerialPort.PortName = PortName
            Me.mSerialPort.Open()

            ' Change the input direction if user wants to; a set bit makes the line an output
            Dim ConfigInputsMask As Integer
            For lineNum = 1 To 8
                If Me.Lines(lineNum - 1).LineType = HardwareLineTypeEnum.Output Then
                    ConfigInputsMask = ConfigInputsMask Or CInt(2 ^ (lineNum - 1))
                End If
            Next lineNum
            Write(-1, True, System.Text.Encoding.ASCII.GetBytes("!C" & ConfigInputsMask.ToString & vbCr))

            Dim myServer = HardwareServer.Instance
            myServer.AddServerLogEntry(Nothing, $"{Me.Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
            Me.Logger?.Information("Device Opened")

            Open = True
        Catch ex As Exception
            Dim myServer = HardwareServer.Instance
            myServer.AddServerLogEntry(Nothing, $"{Me.Description}: Device failed to open: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            Me.Logger?.Error(ex, "Failed to open: {Exception}")
            AppendException(DebugMode.Normal, ex)
            Open = False
        End Try
        ExitMethod()
    End Function

    Public Overrides Sub Close()
        EnterMethod()

        If Me.mSerialPort IsNot Nothing Then
            Try
                Me.mSerialPort.Close()
            Catch ex As Exception

                Dim msg As String = "Error closing device: " & ex.Message
                Append(msg)
                Me.Logger?.Error(ex, "Error closing Serial Port: {Exception}")

            End Try
        End If

        Me.Logger?.Information("Device Closed")

        ExitMethod()
    End Sub

    ''' <summary>
    ''' Writes raw bytes and returns False instead of throwing when the port write fails; a
    ''' LineIndex of -100 suppresses the entry and exit trace.
    ''' </summary>
    Public Function Write(ByVal LineIndex As Integer, ByVal NewLineState As Boolean, Data() As Byte) As Boolean
        If LineIndex <> -100 Then
            EnterMethod(DebugMode.Maximum, "Data: " & BitConverter.ToString(Data))
        End If

        Try

            Me.mSerialPort.Write(Data, 0, Data.Length)
            Write = True

        Catch ex As Exception
            Write = False
            Dim msg As String = "Error Writing to device: " & ex.Message
            Append(msg)
            Me.Logger?.Error(ex, "Error writing to device: {Exception}")
        End Try
        If LineIndex <> -100 Then
            ExitMethod()
        End If

    End Function

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.RS232
        End Get
    End Property

    Public Overrides Function GetAdditionalParametersXml() As XElement
        Dim node As New XElement(XName.Get("additionalParameters"))
        With node
            ' PortName is wrapped in CDATA; SetAdditionalParametersXml reads it back through the
            ' element's Value.
            .Add(New XElement(XName.Get("portName"), New XCData(Me.PortName)))
        End With
        Return node
    End Function

    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        If node Is Nothing Then Return False
        EnterMethod()
        Dim success As Boolean
        Try
            ' Without a portName element, ElementAtOrDefault gives Nothing and .Value throws; the
            ' catch returns False and PortName keeps its old value.
            Me.PortName = node.Descendants(XName.Get("portName")).ElementAtOrDefault(0).Value
            success = True
        Catch ex As Exception
            success = False
        End Try
        Dim outStr As String = $"COM Port name is: {Me.PortName}"
        Append(outStr)
        ExitMethod()
        Return success
    End Function

    Private Sub mSerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles mSerialPort.DataReceived
        EnterMethod(DebugMode.Maximum)
        Dim readBuffer As Byte() = New Byte(1023) {}
        Dim bytesRead As Integer

        Try

            ' Reads at most 1024 bytes per event; any further bytes stay in the port's buffer.
            bytesRead = Me.mSerialPort.Read(readBuffer, 0, Math.Min(Me.mSerialPort.BytesToRead, readBuffer.Length))
        Catch ex As Exception
            ExitMethod(DebugMode.Maximum, "Error Reading Serial Port: " & ex.Message)
            Me.Logger?.Error(ex, "Error reading Serial Port: {Exception}")
            Return
        End Try

        Dim str = System.Text.Encoding.Default.GetString(readBuffer, 0, bytesRead)
        Me.mBuffer = Me.mBuffer & str

        Append("Serial Device Buffer is now: " & Me.mBuffer, DebugMode.Maximum)
        Me.Logger?.Information("Message: {Str}", str)

        'str contains a string of ANSI characters, presumably term. by CR, LF, or nulls

        '!C 0-7 = Set line direction where 0= in, 1 = out
        '!W 0-7 = write state of outputs, details state after change
        '!R 0-7 = read state of inputs
        '!I 0-7 = input status change report

        Dim indx As Integer


        ' Resynchronises on the start character: text before the first '!' is dropped, and when
        ' there is no '!' the whole buffer is discarded.
        If Not Me.mBuffer.StartsWith("!") Then
            indx = Me.mBuffer.IndexOf("!")
            If indx > 0 Then
                'discard characters before start of message...
                Me.mBuffer = Me.mBuffer.Substring(indx)
            ElseIf indx = 0 Then
                'do nothing
            Else
                Me.mBuffer = ""
            End If
        End If

        ' Only the first CR-terminated message is handled per event; another complete message left
        ' in mBuffer waits for the next DataReceived.
        indx = Me.mBuffer.IndexOf(Chr(13))

        If (indx > -1) Then

            Dim newMessage As String = Me.mBuffer.Substring(0, indx)
            If newMessage.Trim.Length <> 0 Then

                Me.mBuffer = Me.mBuffer.Substring(indx + 1)

                If newMessage.StartsWith("!I") Then
                    'line state change event

                    Dim newValue As Integer = Val(newMessage.Substring(3))

                    For Each line In Me.Lines

                        If line.LineType = HardwareLineTypeEnum.Input Then
                            line.WasOn = line.IsOn
                            ' Each input line reads bit LineIndex-1, and WasOn keeps the old value
                            ' so that GetEvents sees the change.
                            line.IsOn = line.ActiveLow Xor ((newValue And CLng(2 ^ (line.LineIndex - 1))) <> 0)
                        End If

                    Next line
                ElseIf newMessage.StartsWith("!A") Then
                ElseIf newMessage.StartsWith("!N") Then
                End If
            End If
        End If

        ExitMethod(DebugMode.Maximum)
    End Sub

    Private Sub mSerialPort_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles mSerialPort.ErrorReceived

    End Sub

    Private Sub mSerialPort_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles mSerialPort.PinChanged

    End Sub

    Public Overrides Function GetEvents() As List(Of HardwareEvent)
        Dim myEvents As New List(Of HardwareEvent)

        For Each line In Me.Lines.Select(Function(l) l)
            ' A line yields an event when either its on/off value or its state differs from its
            ' previous one.
            If (line.IsOn <> line.WasOn) Or (line.State <> line.PreviousState) Then
                myEvents.Add(New HardwareEvent(Me, line, Me.ServerInfo))
            End If
        Next line

        Return myEvents
    End Function

    Public Overrides Sub ReadInputs()

    End Sub

    Public Overrides Sub WriteOutputs()

        Dim myEvents As New List(Of HardwareEvent)


        'First change outputs which have changed (If output is flashing we must toggle the value for them even though this doesn't change the line state)
        Dim lastValues As Integer = 0
        ' Builds the !W mask by list position: bit lineIndex-1 holds the physical level, set when
        ' the line is on for normal lines and when it is off for ActiveLow lines.
        For lineIndex = 1 To 8
            Dim theLine = Me.Lines(lineIndex - 1)

            Dim newLineState As HardwareLineStateEnum
            Dim newIsOn As Boolean = False
            Select Case theLine.LineType

                Case HardwareLineTypeEnum.Unused

                Case HardwareLineTypeEnum.Input

                Case HardwareLineTypeEnum.Output

                    newIsOn = False 'default to off
                    Select Case theLine.State
                        Case HardwareLineStateEnum.Invalid
                            ' Invalid lines are skipped entirely, which leaves their bit at 0 and
                            ' their state untouched.
                            Continue For
                        Case HardwareLineStateEnum.Clear
                            newIsOn = False
                            newLineState = HardwareLineStateEnum.Clear
                        Case HardwareLineStateEnum.Flash
                            newIsOn = Me.FlashingNowOn
                            newLineState = HardwareLineStateEnum.Flash
                        Case HardwareLineStateEnum.Pulse
                            ' An expired pulse is turned into Clear here as well as in
                            ' TurnOffPulses.
                            Dim tnow = Now.Ticks
                            Dim remainingTicks = (theLine.PulseEnd.Ticks - tnow)
                            If remainingTicks <= 0 Then
                                theLine.PulseDuration = TimeSpan.Zero
                                theLine.PulseEnd = Nothing
                                newLineState = HardwareLineStateEnum.Clear
                                newIsOn = False
                            Else
                                newIsOn = True
                                newLineState = HardwareLineStateEnum.Pulse

                            End If

                        Case HardwareLineStateEnum.Set
                            newIsOn = True
                            newLineState = HardwareLineStateEnum.Set
                    End Select

                    If newIsOn Then
                        If Not theLine.ActiveLow Then lastValues = lastValues Or CInt(2 ^ (lineIndex - 1))
                    Else
                        If theLine.ActiveLow Then lastValues = lastValues Or CInt(2 ^ (lineIndex - 1))
                    End If
                    ' Stores the computed value and state on the line so that GetEvents can report
                    ' the change.
                    Me.ChangeLineState(theLine, newIsOn, newLineState)
            End Select
        Next lineIndex

        If lastValues <> Me.mLastPortValue Then
            'Send message to turn relays on or off...
            Me.Write(-1, True, System.Text.Encoding.ASCII.GetBytes("!W" & lastValues & vbCr))
        End If
        Me.mLastPortValue = lastValues
    End Sub

    ''' <summary>
    ''' Copying current values into previous ones stops GetEvents from reporting the same input
    ''' change again.
    ''' </summary>
    Protected Friend Overrides Sub ResetInputLineStates()
        For Each line In Me.Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Input)
            line.WasOn = line.IsOn
            line.PreviousState = line.State
        Next line
    End Sub

    Protected Friend Overrides Sub ResetOutputLineStates()
        For Each line In Me.Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Output)
            line.WasOn = line.IsOn
            line.PreviousState = line.State
        Next line
    End Sub

    ''' <summary>
    ''' Changes nothing and returns False when IsOn and State both already match; otherwise it saves
    ''' the old values into WasOn and PreviousState before overwriting them.
    ''' </summary>
    Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean
        Dim hasChanged As Boolean = False
        If theLine IsNot Nothing Then
            With theLine
                If (nowIsOn <> .IsOn) Or (newState <> .State) Then
                    .WasOn = .IsOn
                    .PreviousState = .State
                    .IsOn = nowIsOn
                    .State = newState
                    hasChanged = True
                    Me.Logger?.Information("Line {Line} changed to {State}", .LineIndex, .State)
                End If
            End With
        End If
        Return hasChanged
    End Function

    Public Overrides Sub TurnOffPulses()
        For Each line In Me.Lines
            ' Clears expired pulses on any line type without writing to the port; the next
            ' WriteOutputs sees Clear and drops that line's bit.
            If line.State = HardwareLineStateEnum.Pulse AndAlso (line.PulseEnd < Now) Then
                ChangeLineState(line, False, HardwareLineStateEnum.Clear)
            End If
        Next
    End Sub

End Class
