' Two devices exchange line states over UDP port 2001 as 10-byte packets: the ASCII prefix
' "AEQ_RUN:", then a line-number byte and a state byte. ReceiveAEQVirtualGPO binds the port and
' runs a pool thread that blocks on Receive and maps each valid packet onto one of 255 input
' lines. SendAEQVirtualGPI keeps a pool thread connecting to IPAddress, and WriteOutputs sends one
' packet for each output line whose values differ from their previous ones. Both classes set
' ReuseAddress and non-exclusive use, so each can bind port 2001 alongside another socket that
' does the same. ChangeLineState records the prior IsOn/State in WasOn/PreviousState, GetEvents
' reports lines where these differ, and the reset methods copy current values back to end that
' difference.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Net
Imports System.Threading
Imports System.Xml.Linq
Imports System.Linq
Imports System.Net.Sockets
Imports System.Drawing

<DataContract>
Public Class ReceiveAEQVirtualGPO
    Inherits DeviceBase2

    ''' <summary>
    ''' Created in Open and read by ReceiveThread on a pool thread; Close closes it to release the
    ''' blocked Receive, then disposes it and sets it to Nothing.
    ''' </summary>
    Private _UdpClient As UdpClient
    ''' <summary>
    ''' Set True in Open before the thread is queued and set False first in Close, so exceptions
    ''' caused by closing the socket are neither logged nor retried.
    ''' </summary>
    Private _IsRunning As Boolean
    ''' <summary>
    ''' Set by ReceiveThread in its Finally as it exits; Close waits on it before disposing the
    ''' client.
    ''' </summary>
    Private _ThreadEvent As ManualResetEvent

    Public Sub New()
        ___BRDebug.EnterMethod()
        Description = "Receive From AEQ Virtual GPO"
        ' 255 lines with indices 1 to 255, one per possible line byte; a packet with line byte 0
        ' matches no line and is ignored.
        InputLineCount = 255
        ExtraInputLineCount = 0
        OutputLineCount = 0
        ExtraOutputLineCount = 0

        For i = 1 To InputLineCount
            Dim l As New Line
            l.LineType = HardwareLineTypeEnum.Input
            l.ActiveLow = False
            l.Available = True
            With l
                .Color = Color.FromArgb(97, 132, 62).ToArgb()
                .Description = "Input Line " & i
                .LineIndex = i
            End With
            Me.Lines.Add(l)
        Next

        ___BRDebug.ExitMethod()
    End Sub

    Public Overrides ReadOnly Property Type() As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.AeqReceiveGpo
        End Get
    End Property

    Public Overrides Sub Close()
        ___BRDebug.EnterMethod()
        ' Cleared before the socket is closed, so the exception Receive throws is treated as
        ' shutdown and the Loop While condition ends the thread.
        _IsRunning = False

        If _UdpClient IsNot Nothing Then
            ' Closing the socket makes the pending Receive throw, which is the only thing that
            ' unblocks the receive thread.
            _UdpClient.Close()
            ' Waits up to a second for ReceiveThread to signal that it has finished. If the wait
            ' times out, the handle is disposed anyway.
            _ThreadEvent?.WaitOne(1000)

            Try
                _UdpClient.Dispose()
            Catch ex As Exception
                ___BRDebug.Append($"Error disposing UDP client: {ex.Message}", DebugMode.Normal, DebugIndent.None)
                Logger?.Error(ex, "Error closing UDP client: {Exception}")
            Finally
                _UdpClient = Nothing
            End Try
        End If

        If _ThreadEvent IsNot Nothing Then
            Try
                _ThreadEvent.Dispose()
            Catch ex As Exception
                ___BRDebug.Append($"Error disposing thread event: {ex.Message}", DebugMode.Normal, DebugIndent.None)
                Logger?.Error(ex, "Error closing UDP thread: {Exception}")
            Finally
                _ThreadEvent = Nothing
            End Try
        End If

        Logger?.Information("Device Closed")
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Nothing to poll: input arrives asynchronously through ReceiveThread and ParseInput.
    ''' </summary>
    Public Overrides Sub ReadInputs()
        Return
    End Sub

    Private Sub ReceiveThread()
        ___BRDebug.EnterMethod()
        ' Filled by Receive with the sender's endpoint; packets are accepted from any sender.
        Dim ep As IPEndPoint = Nothing

        Try
            Do
                Try
                    Dim buffer = _UdpClient.Receive(ep)
                    ParseInput(buffer)
                Catch ex As Exception
                    ' While running, a failed receive is logged and followed by a 100 ms pause so
                    ' a repeating error does not spin the loop; after Close the exception is
                    ' silently dropped.
                    If _IsRunning Then
                        Logger?.Error(ex, "Error receiving over UDP: {Exception}")
                        Thread.Sleep(100)
                    End If
                End Try
            Loop While _IsRunning
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
            Logger?.Error(ex, "Error reading UDP: {Exception}")
        Finally
            ' Runs however the thread exits, letting Close stop waiting.
            _ThreadEvent?.Set()
        End Try
        ___BRDebug.ExitMethod()
    End Sub

    Private Sub ParseInput(buffer As Byte())
        ' Exactly 10 bytes are required: 8 prefix bytes, the line byte and the state byte; any
        ' other length is dropped without logging.
        If buffer IsNot Nothing AndAlso buffer.Count = 10 Then
            If Encoding.ASCII.GetString(buffer).StartsWith("AEQ_RUN:") Then
                Dim i As Byte = buffer(8)
                Dim state = Convert.ToBoolean(buffer(9))
                Dim l As Line = Me.Lines.Where(Function(r) r.LineIndex = i).FirstOrDefault
                If l IsNot Nothing Then
                    ' Runs on the receive thread; a packet repeating the line's current state
                    ' changes nothing.
                    ChangeLineState(l, state, If(state, HardwareLineStateEnum.Pulse, HardwareLineStateEnum.Clear))
                End If
            End If
        End If
    End Sub

    Public Overrides Sub WriteOutputs()
        Return
    End Sub

    Public Overrides Function Open(logDir As String) As Boolean
        Me.InitLog(Path.Combine(logDir, ___BRGeneral.SanitiseFilename(Me.Description, "") & ".log"))
        ___BRDebug.EnterMethod()
        Dim result As Boolean
        Try
            ' IPv4 only.
            _UdpClient = New UdpClient(AddressFamily.InterNetwork)
            _UdpClient.ExclusiveAddressUse = False
            _UdpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            ' Address 0 is IPAddress.Any, so the socket listens on every IPv4 interface.
            Dim localEp As New IPEndPoint(0, 2001)
            _UdpClient.Client.Bind(localEp)

            _ThreadEvent = New ManualResetEvent(False)

            _IsRunning = True
            ' The flag and event are set before queuing so the thread finds both ready.
            ThreadPool.QueueUserWorkItem(AddressOf ReceiveThread)
            HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device opened", Me.Description), HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")
            result = True
        Catch ex As Exception
            HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device failed to open: {1}", Me.Description, ex.Message), HardwareServerLogEntry.StatusEnum.Error)
            Logger?.Error(ex, "Failed to open: {Exception}")
            ___BRDebug.AppendException2(ex)
        End Try
        ___BRDebug.ExitMethod()

        Return result
    End Function

    Public Overrides Function GetAdditionalParametersXml() As XElement
        ' The receiver has no extra settings; SetAdditionalParametersXml ignores its node and
        ' returns True.
        Return Nothing
    End Function

    Public Overrides Function SetAdditionalParametersXml(ByVal node As System.Xml.Linq.XElement) As Boolean
        Return True
    End Function

    Public Overrides Function GetEvents() As List(Of HardwareEvent)
        Dim events As New List(Of HardwareEvent)

        For Each l As Line In (From line In Me.Lines Select line)
            ' A line stays reported until ResetInputLineStates copies its current values into
            ' WasOn and PreviousState.
            If l.IsOn <> l.WasOn Or l.State <> l.PreviousState Then
                events.Add(New HardwareEvent(Me, l, Me.ServerInfo))
            End If
        Next

        Return events
    End Function

    Public Overrides Function ChangeLineState(ByRef theLine As Line, ByVal nowIsOn As Boolean, ByVal newState As HardwareLineStateEnum) As Boolean
        Dim stateChanged As Boolean = False

        If theLine IsNot Nothing Then
            With theLine
                ' Only a real change overwrites WasOn and PreviousState, so a repeated identical
                ' update does not erase the difference GetEvents looks for.
                If (nowIsOn <> .IsOn) Or (newState <> .State) Then
                    .WasOn = .IsOn
                    .PreviousState = .State

                    .IsOn = nowIsOn
                    .State = newState
                    stateChanged = True
                    Logger?.Information("Line {Line} changed to {State}", .LineIndex, .State)
                End If
            End With
        End If

        Return stateChanged
    End Function

    Protected Friend Overrides Sub ResetInputLineStates()
        For Each theLine In Me.Lines
            With theLine
                .WasOn = .IsOn
                .PreviousState = .State
            End With
        Next
    End Sub

    Public Overrides Sub TurnOffPulses()
        For Each l As Line In Me.Lines
            With l
                If .State = HardwareLineStateEnum.Pulse Then
                    ' PulseEnd is not set anywhere in this class; a line that ParseInput set to
                    ' Pulse is cleared here once that time has passed.
                    If .PulseEnd < Now Then ChangeLineState(l, False, HardwareLineStateEnum.Clear)
                End If
            End With
        Next
    End Sub
End Class

<DataContract>
Public Class SendAEQVirtualGPI
    Inherits DeviceBase2

    ''' <summary>
    ''' Destination host for ConnectThread on port 2001; persisted as a data member and through the
    ''' additional-parameters XML.
    ''' </summary>
    <DataMember> Public Property IPAddress As String = ""

    Private _udpClient As UdpClient
    Private _IsRunning As Boolean
    ''' <summary>
    ''' Set by ConnectThread after Connect succeeds and cleared by a send failure or Close, which
    ''' makes ConnectThread connect again on its next pass.
    ''' </summary>
    Private _isConnected As Boolean

    Public Sub New()
        ___BRDebug.EnterMethod()
        Description = "Send To AEQ Virtual GPI"
        InputLineCount = 0
        ExtraInputLineCount = 0
        ' 255 output lines; each LineIndex fits the single line byte written by GetOutputCommand.
        OutputLineCount = 255
        ExtraOutputLineCount = 0

        For i = 1 To OutputLineCount
            Dim l As New Line
            l.LineType = HardwareLineTypeEnum.Output
            l.ActiveLow = False
            l.Available = True
            With l
                .Color = Color.FromArgb(28, 133, 255).ToArgb()
                .Description = "Output Line " & i
                .LineIndex = i
            End With
            Me.Lines.Add(l)
        Next

        ___BRDebug.ExitMethod()
    End Sub

    Public Overrides ReadOnly Property Type() As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.AeqSendGpi
        End Get
    End Property

    Public Overrides Sub Close()
        ___BRDebug.EnterMethod()
        ' ConnectThread checks this flag after each sleep and exits once it is False.
        _IsRunning = False

        If _udpClient IsNot Nothing Then
            Try
                _udpClient.Dispose()
            Catch ex As Exception
                ___BRDebug.AppendException2(ex)
                Logger?.Error(ex, "Error closing UDP client: {Exception}")
            Finally
                _udpClient = Nothing
            End Try
        End If

        Logger?.Information("Device Closed")
        _isConnected = False
        ___BRDebug.ExitMethod()
    End Sub

    Public Overrides Sub ReadInputs()
    End Sub

    Public Overrides Sub WriteOutputs()
        ' Each entry is one complete 10-byte packet.
        Dim outputs As New List(Of List(Of Byte))

        'Need to handle this one differently as like a sound card, it could flicker on an off at any rate
        For i = 0 To Me.OutputLineCount - 1
            ' Indexing by position relies on Lines holding the lines in the LineIndex order the
            ' constructor created.
            Dim l As Line = Me.Lines(i)
            ' A line switched from off to on since its last reset produces a packet with state
            ' byte 1; unchanged lines send nothing.
            If (l.State <> l.PreviousState) OrElse (l.IsOn <> l.WasOn) Then
                outputs.Add(GetOutputCommand(l.LineIndex, l.IsOn))
            End If
        Next

        'Send these with no delay as its udp
        If outputs.Count <> 0 Then
            Try
                For Each b In outputs
                    ' Send without an endpoint needs the client to be connected; if it throws, the
                    ' rest of this batch is skipped and the connection is marked lost for
                    ' ConnectThread to retry.
                    _udpClient.Send(b.ToArray, b.Count)
                Next
            Catch ex As Exception
                _isConnected = False
                Logger?.Error(ex, "Error sending over UDP: {Exception}")
            End Try
        End If
    End Sub

    Private Function GetOutputCommand(lineNumber As Integer, isOn As Boolean) As List(Of Byte)
        Dim b As List(Of Byte) = Encoding.ASCII.GetBytes("AEQ_RUN:").ToList
        b.Add(CByte(lineNumber))
        ' CInt(True) is -1 in Visual Basic, so Math.Abs turns it into 1; False gives 0.
        b.Add(CByte(Math.Abs(CInt(isOn))))
        Return b
    End Function

    Public Overrides Function Open(logDir As String) As Boolean
        Me.InitLog(Path.Combine(logDir, ___BRGeneral.SanitiseFilename(Me.Description, "") & ".log"))
        ___BRDebug.EnterMethod()
        Dim result As Boolean
        Try
            _udpClient = New UdpClient()
            _udpClient.ExclusiveAddressUse = False
            _udpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)

            ' A failed bind is only traced and Open still succeeds; the socket is then bound to a
            ' system-chosen port when it first connects or sends.
            Try
                Dim localEp As New IPEndPoint(0, 2001)
                _udpClient.Client.Bind(localEp)
            Catch ex As Exception
                ___BRDebug.AppendException2(ex)
            End Try

            _IsRunning = True
            ThreadPool.QueueUserWorkItem(AddressOf ConnectThread)
            HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device opened", Me.Description), HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")
            result = True
        Catch ex As Exception
            HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device failed to open: {1}", Me.Description, ex.Message), HardwareServerLogEntry.StatusEnum.Error)
            Logger?.Error(ex, "Failed to open: {Exception}")
            ___BRDebug.AppendException2(ex)
        End Try
        ___BRDebug.ExitMethod()

        Return result
    End Function

    Private Sub ConnectThread()
        ___BRDebug.EnterMethod()
        Do
            Try
                If Not _isConnected Then
                    ' Connect on a UDP socket only sets the default remote endpoint and sends
                    ' nothing, so it can fail on an unresolvable IPAddress but not on an
                    ' unreachable host.
                    _udpClient.Connect(Me.IPAddress, 2001)
                    _isConnected = True
                End If
            Catch ex As Exception
                _isConnected = False
            Finally
                ' Sleeps even after a successful connect, so the loop polls _isConnected every
                ' second until Close clears _IsRunning.
                If _IsRunning Then Thread.Sleep(1000)
            End Try
        Loop While _IsRunning
        ___BRDebug.ExitMethod()
    End Sub


    Public Overrides Function GetAdditionalParametersXml() As XElement
        Dim node As New XElement("additionalParameters")
        With node
            ' Written as an aeqIpAddress element, the name SetAdditionalParametersXml searches
            ' for.
            .Add(<aeqIpAddress><%= Me.IPAddress %></aeqIpAddress>)
        End With

        Return node
    End Function

    Public Overrides Function SetAdditionalParametersXml(ByVal node As System.Xml.Linq.XElement) As Boolean
        If node Is Nothing Then Return False
        With node
            If node Is Nothing Then Return False
            ___BRDebug.EnterMethod()
            Try
                ' If the element is missing, ElementAtOrDefault gives Nothing and reading Value
                ' throws; the empty Catch keeps the old IPAddress and the method still returns
                ' True.
                Me.IPAddress = node.Descendants(XName.Get("aeqIpAddress", "")).ElementAtOrDefault(0).Value
            Catch ex As Exception
            End Try
        End With

        Return True
    End Function

    Public Overrides Function GetEvents() As List(Of HardwareEvent)
        Dim events As New List(Of HardwareEvent)

        For Each l As Line In (From line In Me.Lines Select line)
            ' A line stays reported until ResetOutputLineStates copies its current values back.
            If l.IsOn <> l.WasOn Or l.State <> l.PreviousState Then
                events.Add(New HardwareEvent(Me, l, Me.ServerInfo))
            End If
        Next

        Return events
    End Function

    ''' <summary>
    ''' After this, WriteOutputs sends nothing for a line until its state changes again.
    ''' </summary>
    Protected Friend Overrides Sub ResetOutputLineStates()
        For Each theLine In Me.Lines
            With theLine
                .WasOn = .IsOn
                .PreviousState = .State
            End With
        Next
    End Sub

    Public Overrides Function ChangeLineState(ByRef theLine As Line, ByVal nowIsOn As Boolean, ByVal newState As HardwareLineStateEnum) As Boolean
        Dim stateChanged As Boolean = False

        If theLine IsNot Nothing Then
            With theLine
                ' Only a real change overwrites WasOn and PreviousState, so calling this again
                ' with the same values does not make WriteOutputs send a second packet.
                If (nowIsOn <> .IsOn) Or (newState <> .State) Then
                    .WasOn = .IsOn
                    .PreviousState = .State

                    .IsOn = nowIsOn
                    .State = newState
                    stateChanged = True
                    Logger?.Information("Line {Line} changed to {State}", .LineIndex, .State)
                End If
            End With
        End If

        Return stateChanged
    End Function

    Public Overrides Sub TurnOffPulses()
        For Each l As Line In Me.Lines
            With l
                If .State = HardwareLineStateEnum.Pulse Then
                    ' A pulsed output whose PulseEnd has passed is cleared, so the next
                    ' WriteOutputs sends its packet with state byte 0.
                    If .PulseEnd < Now Then ChangeLineState(l, False, HardwareLineStateEnum.Clear)
                End If
            End With
        Next
    End Sub

End Class
