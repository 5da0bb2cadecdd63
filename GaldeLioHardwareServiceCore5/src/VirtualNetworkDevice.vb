Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml.Linq
Imports GaldeLio.Common5

''' <summary>
''' Lines driven by text over the network. Received text (TCP listen, UDP listen) that matches a
''' line's on or off text switches that input line; an output line that changes sends its on or off
''' text by TCP connect and UDP send. With UseComPort the same text goes over a serial port instead.
''' Lines 1 to 16 start as inputs and 17 to 24 as outputs.
''' </summary>
<DataContract>
<DebuggerDisplay("{Description}")>
Public Class VirtualNetworkDevice
    Inherits DeviceBase

    ''' <summary>
    ''' Single: the on and off expressions hold {0} for the line number. Advanced: each line has its
    ''' own on and off text, matched as a regular expression.
    ''' </summary>
    Public Enum StringMatchEnum
        ''' <summary>
        ''' Normal, SingleString and Single share the value 0, and Advanced and AdvancedRegex share
        ''' 1, so every test against Normal in this class also covers the other two names.
        ''' </summary>
        Normal = 0
        SingleString = 0
        [Single] = 0
        AdvancedRegex = 1
        Advanced = 1
    End Enum

    ''' <summary>
    ''' With InputCount this fixes the layout built in New: 24 lines, the first 16 inputs, which
    ''' leaves 24 - 16 = 8 outputs.
    ''' </summary>
    Private Const LineCount As Integer = 24
    Private Const InputCount As Integer = 16

    ''' <summary>
    ''' The listen settings are read only in Open, so a change to them takes effect at the next
    ''' Open; the send settings are read again for each message in SendQueued.
    ''' </summary>
    <DataMember> Public Property TcpListenEnabled As Boolean
    <DataMember> Public Property TcpListenPort As Integer = 10000
    <DataMember> Public Property UdpListenEnabled As Boolean
    <DataMember> Public Property UdpListenPort As Integer = 20000
    <DataMember> Public Property TcpConnectEnabled As Boolean
    <DataMember> Public Property TcpConnectAddress As String = ""
    <DataMember> Public Property TcpConnectPort As Integer = 10000
    ''' <summary>
    ''' When true, one connection is opened in Open and reused, and SendByTcp opens it again when it
    ''' is missing or dropped. When false, SendByTcp opens a fresh connection for each message,
    ''' greets it and closes it.
    ''' </summary>
    <DataMember> Public Property TcpConnectKeepConnected As Boolean
    <DataMember> Public Property UdpSendEnabled As Boolean
    <DataMember> Public Property UdpSendAddress As String = ""
    <DataMember> Public Property UdpSendPort As Integer = 20000
    <DataMember> Public Property OnExpression As String = "LINE {0} ON"
    <DataMember> Public Property OffExpression As String = "LINE {0} OFF"
    <DataMember> Public Property StringMatchMode As StringMatchEnum = StringMatchEnum.Normal
    ''' <summary>
    ''' URL-encoded, as the configuration app edits it; "%0D" is a carriage return.
    ''' </summary>
    <DataMember> Public Property Terminator As String = "%0D"
    ''' <summary>
    ''' Read by Greet, which runs on each accepted TCP client and on each outgoing TCP connection,
    ''' but never on the serial port or UDP.
    ''' </summary>
    <DataMember> Public Property SendCommandOnConnect As Boolean
    ''' <summary>
    ''' URL-encoded, like Terminator.
    ''' </summary>
    <DataMember> Public Property OnConnectCommand As String = ""
    ''' <summary>
    ''' When true, Open ignores every TCP and UDP setting and SendQueued writes only to the serial
    ''' port.
    ''' </summary>
    <DataMember> Public Property UseComPort As Boolean
    <DataMember> Public Property ComPort As String = ""
    ''' <summary>
    ''' Baud rate, data bits, parity (System.IO.Ports.Parity) and stop bits, comma separated.
    ''' </summary>
    <DataMember> Public Property ComPortSettings As String = "9600,8,0,1"
    ''' <summary>
    ''' Used only in Advanced mode and looked up by LineNumber; only the first entry for a line
    ''' number counts, because CommandText uses FirstOrDefault.
    ''' </summary>
    <DataMember> Public Property LineCommands As New List(Of VNDLineCommand)

    ''' <summary>
    ''' The service's mutex, taken around line changes made from network threads.
    ''' </summary>
    <IgnoreDataMember> Public Property Mutex As Mutex

    ''' <summary>
    ''' The clients connected to the TCP listener.
    ''' </summary>
    <IgnoreDataMember> Public ReadOnly Property ConnectedClients As List(Of Socket)
        Get
            ' _clients is Nothing until the first Open. After that a copy is returned, so callers
            ' can enumerate it while network threads add and remove sockets.
            If _clients Is Nothing Then Return Nothing
            SyncLock _clients
                Return _clients.ToList
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Close clears this before shutting the sockets, so the worker loops end and the exceptions
    ''' raised by the closing sockets are not logged as errors.
    ''' </summary>
    Private _running As Boolean
    ''' <summary>
    ''' The list is also its own lock object; every add, remove and enumeration takes SyncLock on
    ''' it.
    ''' </summary>
    Private _clients As List(Of Socket)
    Private _listener As TcpListener
    Private _udpListener As UdpClient
    Private _udpSender As UdpClient
    Private _connection As TcpClient
    Private _serialPort As SerialPort
    ''' <summary>
    ''' Send fills it on the service's thread and SendQueued empties it on its own thread.
    ''' CompleteAdding in Close ends that loop once the remaining items are taken.
    ''' </summary>
    Private _outbox As BlockingCollection(Of String)
    ''' <summary>
    ''' Maps each output LineIndex to the on/off value last queued for it. A missing key reads as
    ''' False, so an output that is off at start sends nothing. Open creates a new dictionary, so
    ''' after a reopen any output that is on is sent again.
    ''' </summary>
    Private _sentStates As Dictionary(Of Integer, Boolean)

    Public Sub New()
        Description = "Virtual Network Device"
        InputLineCount = InputCount
        OutputLineCount = LineCount - InputCount
        For index As Integer = 1 To LineCount
            Dim isInput As Boolean = index <= InputCount
            Lines.Add(New Line With {
                .LineIndex = index,
                .LineType = If(isInput, HardwareLineTypeEnum.Input, HardwareLineTypeEnum.Output),
                .Description = If(isInput, "Input Line ", "Output Line ") & index,
                .Color = If(isInput, Drawing.Color.MediumSeaGreen, Drawing.Color.CornflowerBlue).ToArgb,
                .Available = True})
        Next
    End Sub

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.VirtualNetwork
        End Get
    End Property

#Region "Opening and closing"

    ''' <summary>
    ''' All state is created before any thread starts. On any exception, Close undoes whatever was
    ''' started and False is returned.
    ''' </summary>
    Public Overrides Function Open(logDir As String) As Boolean
        InitLog(Path.Combine(logDir, SanitiseFilename(Description) & ".log"))
        CanFlash = True
        CanPulse = True
        If LineCommands Is Nothing Then LineCommands = New List(Of VNDLineCommand)
        _clients = New List(Of Socket)
        _outbox = New BlockingCollection(Of String)
        _sentStates = New Dictionary(Of Integer, Boolean)
        _running = True
        Try
            If UseComPort Then
                ' Three commas are appended so Split always gives at least four parts, and Val
                ' turns a blank part into 0. The SerialPort arguments are port, baud, parity, data
                ' bits and stop bits, so "9600,8,0,1" gives baud 9600, parity 0, data bits 8 and
                ' stop bits 1.
                Dim settings As String() = (ComPortSettings & ",,,").Split(","c)
                _serialPort = New SerialPort(ComPort, CInt(Val(settings(0))), CType(CInt(Val(settings(2))), Parity), CInt(Val(settings(1))), CType(CInt(Val(settings(3))), StopBits))
                _serialPort.Open()
                ' The serial stream goes through the same ReadStream as TCP clients, so serial
                ' input is also gathered and split at Terminator.
                StartThread(Sub() ReadStream(_serialPort.BaseStream))
            Else
                If TcpListenEnabled Then
                    _listener = New TcpListener(IPAddress.Any, TcpListenPort)
                    _listener.Start()
                    StartThread(AddressOf AcceptClients)
                End If
                If UdpListenEnabled Then
                    _udpListener = New UdpClient(UdpListenPort)
                    StartThread(AddressOf ReceiveDatagrams)
                End If
                If UdpSendEnabled Then _udpSender = New UdpClient()
                ' With keep-connected off nothing connects here. Connect logs its own failures and
                ' does not throw, so Open still succeeds when the peer is unreachable.
                If TcpConnectEnabled AndAlso TcpConnectKeepConnected Then Connect()
            End If
            ' Started on the serial path and the network path alike, because both send through
            ' _outbox.
            StartThread(AddressOf SendQueued)
            HardwareServer.Instance?.AddServerLogEntry(Nothing, $"{Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")
            Return True
        Catch ex As Exception
            HardwareServer.Instance?.AddServerLogEntry(Nothing, $"{Description}: Device failed to open: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            Logger?.Error(ex, "Failed to open: {Exception}")
            ' Close reaches every field through ?. or a Nothing check, so it can undo an Open that
            ' stopped partway.
            Close()
            Return False
        End Try
    End Function

    Public Overrides Sub Close()
        _running = False
        ' Lets SendQueued take the messages still queued and then leave its loop.
        _outbox?.CompleteAdding()
        Try
            _listener?.Stop()
            _udpListener?.Close()
            _udpSender?.Close()
            _connection?.Close()
            _serialPort?.Close()
            ' Each accepted client is closed here, which ends its reader thread. That thread's own
            ' Remove then finds nothing, because the list has already been cleared.
            If _clients IsNot Nothing Then
                SyncLock _clients
                    For Each client In _clients
                        client.Close()
                    Next
                    _clients.Clear()
                End SyncLock
            End If
        Catch ex As Exception
            Logger?.Error(ex, "Error closing: {Exception}")
        End Try
        _listener = Nothing
        _udpListener = Nothing
        _udpSender = Nothing
        _connection = Nothing
        _serialPort = Nothing
        Logger?.Information("Device Closed")
    End Sub

    ''' <summary>
    ''' Background threads do not keep the process alive. Nothing joins them, so Close returns
    ''' without waiting for them.
    ''' </summary>
    Private Shared Sub StartThread(work As ThreadStart)
        Dim worker As New Thread(work) With {.IsBackground = True}
        worker.Start()
    End Sub

#End Region

#Region "Receiving"

    ''' <summary>
    ''' A local copy of _listener is taken, so Close setting the field to Nothing cannot affect this
    ''' loop. Stop makes AcceptSocket throw, and the _running check then exits without logging.
    ''' </summary>
    Private Sub AcceptClients()
        Dim listener As TcpListener = _listener
        While _running
            Try
                Dim client As Socket = listener.AcceptSocket()
                SyncLock _clients
                    _clients.Add(client)
                End SyncLock
                Logger?.Information("Client {Client} connected", client.RemoteEndPoint)
                ' Greet's stream does not own the socket (False), so it leaves the client open.
                ' The reader's stream below owns it (True) and closes the socket when ReadStream's
                ' Using ends.
                Greet(New NetworkStream(client, False))
                ' Each client gets one reader thread, and that thread removes the client from
                ' _clients once the connection ends.
                StartThread(Sub()
                                ReadStream(New NetworkStream(client, True))
                                SyncLock _clients
                                    _clients.Remove(client)
                                End SyncLock
                            End Sub)
            Catch ex As Exception
                If _running Then Logger?.Error(ex, "Error accepting a client: {Exception}")
            End Try
        End While
    End Sub

    Private Sub ReceiveDatagrams()
        Dim udp As UdpClient = _udpListener
        ' Receive fills in the sender's endpoint, which is not used further. Each datagram is
        ' handled by itself, so a command split across two datagrams is not joined.
        Dim from As IPEndPoint = Nothing
        While _running
            Try
                HandleText(Encoding.UTF8.GetString(udp.Receive(from)))
            Catch ex As Exception
                If _running Then Logger?.Error(ex, "Error receiving over UDP: {Exception}")
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Reads a TCP connection or the serial port until it closes. Text is gathered until a
    ''' terminator, so a command may arrive in pieces.
    ''' </summary>
    Private Sub ReadStream(stream As Stream)
        ' Holds the text received after the last terminator and carries it over to the next read.
        Dim pending As New StringBuilder
        Dim buffer(1023) As Byte
        Try
            Using stream
                While _running
                    Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
                    If count <= 0 Then Exit While
                    pending.Append(Encoding.UTF8.GetString(buffer, 0, count))
                    Dim text As String = pending.ToString
                    Dim ending As String = Decode(Terminator)
                    ' LastIndexOf passes every complete command in the buffer to HandleText at
                    ' once, and HandleText splits them. With Terminator ";" and pending "A;B;C",
                    ' found is 3 and last is 4, so "A;B;" is handled and "C" waits. With an empty
                    ' terminator, all text is handled as soon as it is read.
                    Dim found As Integer = If(ending = "", text.Length, text.LastIndexOf(ending, StringComparison.Ordinal))
                    Dim last As Integer = If(found < 0, 0, found + ending.Length)
                    If last > 0 Then
                        HandleText(text.Substring(0, last))
                        pending.Remove(0, last)
                    End If
                End While
            End Using
        Catch ex As Exception
            If _running Then Logger?.Error(ex, "Error reading: {Exception}")
        End Try
    End Sub

    ''' <summary>
    ''' Splits received text at the terminator and switches the input lines whose on or off text
    ''' matches a command. A datagram's last command needs no terminator.
    ''' </summary>
    Friend Sub HandleText(text As String)
        Dim ending As String = Decode(Terminator)
        Dim commands As String() = If(ending = "", {text}, text.Split({ending}, StringSplitOptions.None))
        ' Split leaves an empty last piece after a trailing terminator. Trim and the non-empty
        ' filter drop that piece, blank commands and surrounding whitespace such as a line feed.
        For Each received In commands.Select(Function(c) c.Trim).Where(Function(c) c <> "")
            Logger?.Information("Received {Command}", received)
            ' Every input line is tested against each command, so one command can switch several
            ' lines. The on text is tried first, so text that matches both turns the line on.
            For Each theLine In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Input)
                Dim nowIsOn As Boolean
                If Matches(theLine, received, True) Then
                    nowIsOn = True
                ElseIf Matches(theLine, received, False) Then
                    nowIsOn = False
                Else
                    Continue For
                End If
                ' ChangeLineState returns early when nothing differs, so a repeated command raises
                ' no event.
                Mutex?.WaitOne()
                Try
                    ChangeLineState(theLine, nowIsOn, If(nowIsOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear))
                Finally
                    Mutex?.ReleaseMutex()
                End Try
            Next
        Next
    End Sub

    Private Function Matches(theLine As Line, received As String, isOn As Boolean) As Boolean
        ' In Advanced mode the text is "" for a line with no entry or outside its active time, and
        ' "" never matches, so such a line ignores input.
        Dim text As String = CommandText(theLine, isOn)
        If text = "" Then Return False
        If StringMatchMode = StringMatchEnum.Normal Then
            Return String.Equals(received, text, StringComparison.OrdinalIgnoreCase)
        End If
        Try
            Return Regex.IsMatch(received, "^(?:" & text & ")$", RegexOptions.IgnoreCase)
        Catch ex As ArgumentException
            ' A pattern that is not a valid regular expression falls back to a plain
            ' case-insensitive comparison with its text.
            Return String.Equals(received, text, StringComparison.OrdinalIgnoreCase)
        End Try
    End Function

#End Region

#Region "Sending"

    ''' <summary>
    ''' The on or off text of a line, or "" when the line has none or its time setting rules it
    ''' out now. A line's own text may hold %-escapes, as the configuration app inserts them; a
    ''' "+" in it stays a "+".
    ''' </summary>
    Private Function CommandText(theLine As Line, isOn As Boolean) As String
        ' Normal mode ignores LineCommands and their time settings entirely.
        If StringMatchMode = StringMatchEnum.Normal Then
            Return String.Format(If(isOn, OnExpression, OffExpression), theLine.LineIndex)
        End If
        Dim lineCommand As VNDLineCommand = LineCommands?.FirstOrDefault(Function(c) c.LineNumber = theLine.LineIndex)
        ' IsActive is checked against the current time, so the same line can match or send at one
        ' time of day and not at another.
        If lineCommand Is Nothing OrElse Not lineCommand.IsActive(Now) Then Return ""
        Return Uri.UnescapeDataString(If(If(isOn, lineCommand.OnCommand, lineCommand.OffCommand), ""))
    End Function

    Private Sub Send(text As String)
        ' Each queued message carries the terminator, so the receiver can split it. Empty text
        ' queues nothing, even though WriteOutputs has already recorded the new state in
        ' _sentStates.
        If text <> "" Then _outbox?.TryAdd(text & Decode(Terminator))
    End Sub

    ''' <summary>
    ''' Sends the on-connect command with its terminator, when asked for, on a TCP connection that
    ''' has just opened.
    ''' </summary>
    Private Sub Greet(stream As Stream)
        If Not SendCommandOnConnect Then Return
        ' Writes synchronously on the caller's thread: the accept thread, the SendQueued thread
        ' through SendByTcp, or whoever called Connect.
        Dim data As Byte() = Encoding.UTF8.GetBytes(Decode(OnConnectCommand) & Decode(Terminator))
        stream.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Sends queued commands in order on a thread of its own, so a slow peer does not hold up the
    ''' service's update loop.
    ''' </summary>
    Private Sub SendQueued()
        ' A local copy is taken, so a thread started by an earlier Open keeps consuming its own
        ' completed queue rather than the one a later Open creates.
        Dim outbox As BlockingCollection(Of String) = _outbox
        For Each message In outbox.GetConsumingEnumerable()
            Dim data As Byte() = Encoding.UTF8.GetBytes(message)
            Try
                ' The flags are read again for each message, so one message can go by both UDP and
                ' TCP. All sending shares one Try: if UDP throws, TCP is skipped for that message
                ' and it is not retried.
                If UseComPort Then
                    _serialPort?.Write(data, 0, data.Length)
                Else
                    If UdpSendEnabled Then _udpSender?.Send(data, data.Length, UdpSendAddress, UdpSendPort)
                    If TcpConnectEnabled Then SendByTcp(data)
                End If
                Logger?.Information("Sent {Command}", message)
            Catch ex As Exception
                Logger?.Error(ex, "Error sending {Command}: {Exception}", message)
            End Try
        Next
    End Sub

    Private Sub SendByTcp(data As Byte())
        If TcpConnectKeepConnected Then
            ' Connected reflects the last I/O, so a dropped peer usually shows up as a failed
            ' write. SendQueued logs that failure, and the next message reconnects here.
            If _connection Is Nothing OrElse Not _connection.Connected Then Connect()
            _connection.GetStream.Write(data, 0, data.Length)
        Else
            ' Using disposes the client even when the greeting or the write throws.
            Using client As New TcpClient(TcpConnectAddress, TcpConnectPort)
                Greet(client.GetStream)
                client.GetStream.Write(data, 0, data.Length)
            End Using
        End If
    End Sub

    Private Sub Connect()
        Try
            ' Any old connection is closed first, so at most one is held. On failure the field is
            ' left as Nothing and the error is only logged.
            _connection?.Close()
            _connection = New TcpClient(TcpConnectAddress, TcpConnectPort)
            Logger?.Information("Connected to {Address}:{Port}", TcpConnectAddress, TcpConnectPort)
            Greet(_connection.GetStream)
        Catch ex As Exception
            _connection = Nothing
            Logger?.Error(ex, "Failed to connect to {Address}:{Port}: {Exception}", TcpConnectAddress, TcpConnectPort)
        End Try
    End Sub

    Private Shared Function Decode(text As String) As String
        ' UrlDecode turns %XX escapes into characters and "+" into a space, so "A+B" becomes "A
        ' B". Nothing becomes "" on the way in and on the way out.
        Return If(WebUtility.UrlDecode(If(text, "")), "")
    End Function

#End Region

#Region "Lines"

    Public Overrides Sub ReadInputs()
        ' Inputs arrive on the receiving threads.
    End Sub

    ''' <summary>
    ''' Works out each output line's state and sends its on or off text when it differs from what
    ''' was last sent for the line (off until something is sent).
    ''' </summary>
    Public Overrides Sub WriteOutputs()
        ' Lines in the Invalid state are skipped and keep their last sent value.
        For Each theLine In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Output AndAlso l.State <> HardwareLineStateEnum.Invalid)
            Dim nowIsOn As Boolean
            Dim newState As HardwareLineStateEnum = theLine.State
            Select Case theLine.State
                Case HardwareLineStateEnum.Set
                    nowIsOn = True
                Case HardwareLineStateEnum.Flash
                    ' The line's on/off follows FlashingNowOn, so the sent text alternates
                    ' whenever that value flips, while State stays Flash.
                    nowIsOn = FlashingNowOn
                Case HardwareLineStateEnum.Pulse
                    ' A pulse is on until PulseEnd. After that the line turns Clear in the same
                    ' pass, and its off text is queued below.
                    nowIsOn = theLine.PulseEnd > Now
                    If Not nowIsOn Then newState = HardwareLineStateEnum.Clear
                Case Else
                    nowIsOn = False
            End Select
            ChangeLineState(theLine, nowIsOn, newState)
            Dim sentOn As Boolean
            ' TryGetValue leaves sentOn False when the line has no entry yet.
            _sentStates.TryGetValue(theLine.LineIndex, sentOn)
            If nowIsOn <> sentOn Then
                _sentStates(theLine.LineIndex) = nowIsOn
                Send(CommandText(theLine, nowIsOn))
            End If
        Next
    End Sub

    Public Overrides Function GetEvents() As List(Of HardwareEvent)
        ' Each line, input or output, whose on/off or state differs from its stored previous
        ' values gives one event. The Reset methods copy the current values into the previous
        ' ones, so the same change is not reported twice.
        Return Lines.Where(Function(l) l.IsOn <> l.WasOn OrElse l.State <> l.PreviousState).Select(Function(l) New HardwareEvent(Me, l, ServerInfo)).ToList
    End Function

    Protected Friend Overrides Sub ResetInputLineStates()
        For Each theLine In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Input)
            theLine.WasOn = theLine.IsOn
            theLine.PreviousState = theLine.State
        Next
    End Sub

    Protected Friend Overrides Sub ResetOutputLineStates()
        For Each theLine In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Output)
            theLine.WasOn = theLine.IsOn
            theLine.PreviousState = theLine.State
        Next
    End Sub

    Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean
        ' Nothing is touched when both values already match, so repeated calls do not overwrite
        ' WasOn and PreviousState while a change is still waiting to be reported.
        If theLine Is Nothing OrElse (nowIsOn = theLine.IsOn AndAlso newState = theLine.State) Then Return False
        theLine.WasOn = theLine.IsOn
        theLine.PreviousState = theLine.State
        theLine.IsOn = nowIsOn
        theLine.State = newState
        Logger?.Information("Line {Line} changed to {State}", theLine.LineIndex, theLine.State)
        Return True
    End Function

    Public Overrides Sub TurnOffPulses()
        ' Inputs and outputs alike are turned off here. For an output, the off text follows at the
        ' next WriteOutputs, which finds Clear against a stored True in _sentStates.
        For Each theLine In Lines.Where(Function(l) l.State = HardwareLineStateEnum.Pulse AndAlso l.PulseEnd < Now)
            ChangeLineState(theLine, False, HardwareLineStateEnum.Clear)
        Next
    End Sub

#End Region

#Region "Settings"

    Public Overrides Function GetAdditionalParametersXml() As XElement
        ' The expressions and line texts are written as CDATA so patterns keep their characters as
        ' typed. TimeType and DayOfWeek are written as numbers, StringMatchMode by name, and times
        ' through TimeSpan.ToString.
        Return <additionalParameters>
                   <tcpListenEnabled><%= TcpListenEnabled %></tcpListenEnabled>
                   <tcpListenPort><%= TcpListenPort %></tcpListenPort>
                   <udpListenEnabled><%= UdpListenEnabled %></udpListenEnabled>
                   <udpListenPort><%= UdpListenPort %></udpListenPort>
                   <tcpConnectEnabled><%= TcpConnectEnabled %></tcpConnectEnabled>
                   <tcpConnectAddress><%= TcpConnectAddress %></tcpConnectAddress>
                   <tcpConnectPort><%= TcpConnectPort %></tcpConnectPort>
                   <tcpConnectKeepConnected><%= TcpConnectKeepConnected %></tcpConnectKeepConnected>
                   <udpSendEnabled><%= UdpSendEnabled %></udpSendEnabled>
                   <udpSendAddress><%= UdpSendAddress %></udpSendAddress>
                   <udpSendPort><%= UdpSendPort %></udpSendPort>
                   <onExpression><%= New XCData(If(OnExpression, "")) %></onExpression>
                   <offExpression><%= New XCData(If(OffExpression, "")) %></offExpression>
                   <stringMatchMode><%= StringMatchMode.ToString %></stringMatchMode>
                   <terminator><%= Terminator %></terminator>
                   <sendCommandOnConnect><%= SendCommandOnConnect %></sendCommandOnConnect>
                   <onConnectCommand><%= OnConnectCommand %></onConnectCommand>
                   <useComPort><%= UseComPort %></useComPort>
                   <comPort><%= ComPort %></comPort>
                   <comPortSettings><%= ComPortSettings %></comPortSettings>
                   <lineCommands>
                       <%= From c In If(LineCommands, New List(Of VNDLineCommand))
                           Select <lineCommand>
                                      <lineNumber><%= c.LineNumber %></lineNumber>
                                      <onCommand><%= New XCData(If(c.OnCommand, "")) %></onCommand>
                                      <offCommand><%= New XCData(If(c.OffCommand, "")) %></offCommand>
                                      <timeType><%= CInt(c.TimeType) %></timeType>
                                      <times>
                                          <%= From t In c.Times
                                              Select <time>
                                                         <dayOfWeek><%= CInt(t.DayOfWeek) %></dayOfWeek>
                                                         <startTime><%= t.StartTime.ToString %></startTime>
                                                         <endTime><%= t.EndTime.ToString %></endTime>
                                                     </time> %>
                                      </times>
                                  </lineCommand> %>
                   </lineCommands>
               </additionalParameters>
    End Function

    ''' <summary>
    ''' Missing settings keep their current values.
    ''' </summary>
    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        If node Is Nothing Then Return False
        TcpListenEnabled = XmlFn.ReadSettingFromXml(node, "tcpListenEnabled", TcpListenEnabled)
        TcpListenPort = XmlFn.ReadSettingFromXml(node, "tcpListenPort", TcpListenPort)
        UdpListenEnabled = XmlFn.ReadSettingFromXml(node, "udpListenEnabled", UdpListenEnabled)
        UdpListenPort = XmlFn.ReadSettingFromXml(node, "udpListenPort", UdpListenPort)
        TcpConnectEnabled = XmlFn.ReadSettingFromXml(node, "tcpConnectEnabled", TcpConnectEnabled)
        TcpConnectAddress = XmlFn.ReadSettingFromXml(node, "tcpConnectAddress", TcpConnectAddress)
        TcpConnectPort = XmlFn.ReadSettingFromXml(node, "tcpConnectPort", TcpConnectPort)
        TcpConnectKeepConnected = XmlFn.ReadSettingFromXml(node, "tcpConnectKeepConnected", TcpConnectKeepConnected)
        UdpSendEnabled = XmlFn.ReadSettingFromXml(node, "udpSendEnabled", UdpSendEnabled)
        UdpSendAddress = XmlFn.ReadSettingFromXml(node, "udpSendAddress", UdpSendAddress)
        UdpSendPort = XmlFn.ReadSettingFromXml(node, "udpSendPort", UdpSendPort)
        OnExpression = XmlFn.ReadSettingFromXml(node, "onExpression", OnExpression)
        OffExpression = XmlFn.ReadSettingFromXml(node, "offExpression", OffExpression)
        StringMatchMode = XmlFn.ReadSettingFromXml(node, "stringMatchMode", StringMatchMode)
        Terminator = XmlFn.ReadSettingFromXml(node, "terminator", Terminator)
        SendCommandOnConnect = XmlFn.ReadSettingFromXml(node, "sendCommandOnConnect", SendCommandOnConnect)
        OnConnectCommand = XmlFn.ReadSettingFromXml(node, "onConnectCommand", OnConnectCommand)
        UseComPort = XmlFn.ReadSettingFromXml(node, "useComPort", UseComPort)
        ComPort = XmlFn.ReadSettingFromXml(node, "comPort", ComPort)
        ComPortSettings = XmlFn.ReadSettingFromXml(node, "comPortSettings", ComPortSettings)
        ' A lineCommands element, when present, replaces the whole list; when it is absent the
        ' list stays as it is. Times are found with Descendants, so time elements at any depth
        ' under a lineCommand are read.
        Dim commands As XElement = node.Element("lineCommands")
        If commands IsNot Nothing Then
            LineCommands = commands.Elements("lineCommand").Select(
                Function(c) New VNDLineCommand With {
                    .LineNumber = XmlFn.ReadSettingFromXml(c, "lineNumber", 0),
                    .OnCommand = XmlFn.ReadSettingFromXml(c, "onCommand", ""),
                    .OffCommand = XmlFn.ReadSettingFromXml(c, "offCommand", ""),
                    .TimeType = XmlFn.ReadSettingFromXml(c, "timeType", VNDLineCommand.LineTimeEnum.Never),
                    .Times = c.Descendants("time").Select(
                        Function(t) New VNDLineTime With {
                            .DayOfWeek = XmlFn.ReadSettingFromXml(t, "dayOfWeek", DayOfWeek.Sunday),
                            .StartTime = XmlFn.ReadSettingFromXml(t, "startTime", TimeSpan.Zero),
                            .EndTime = XmlFn.ReadSettingFromXml(t, "endTime", TimeSpan.Zero)}).ToList}).ToList
        End If
        Return True
    End Function

#End Region

End Class

''' <summary>
''' One line's own on and off text, and when the line is active.
''' </summary>
<DataContract>
Public Class VNDLineCommand

    ''' <summary>
    ''' When a line's commands apply: never, always, or in the windows listed in Times.
    ''' </summary>
    Public Enum LineTimeEnum
        ''' <summary>
        ''' Never, None and None_0 share 0, so any of them means inactive.
        ''' </summary>
        Never = 0
        None = 0
        None_0 = 0
        Always = 1
        Specific = 2
    End Enum

    ''' <summary>
    ''' The line's LineIndex, counted from 1.
    ''' </summary>
    <DataMember> Public Property LineNumber As Integer
    <DataMember> Public Property OnCommand As String = ""
    <DataMember> Public Property OffCommand As String = ""
    ''' <summary>
    ''' A new command is inactive until TimeType is set, so in Advanced mode its line neither
    ''' matches nor sends.
    ''' </summary>
    <DataMember> Public Property TimeType As LineTimeEnum = LineTimeEnum.Never
    <DataMember> Public Property Times As New List(Of VNDLineTime)

    ''' <summary>
    ''' The line counted from 0, as a grid row.
    ''' </summary>
    Public Property LineIndex As Integer
        Get
            ' For example, LineNumber 17 gives LineIndex 16, and setting LineIndex 0 gives
            ' LineNumber 1.
            Return LineNumber - 1
        End Get
        Set(value As Integer)
            LineNumber = value + 1
        End Set
    End Property

    Public Function IsActive(at As Date) As Boolean
        Select Case TimeType
            Case LineTimeEnum.Always
                Return True
            Case LineTimeEnum.Specific
                ' Windows include both ends and are compared on the same day only, so a start of
                ' 22:00 with an end of 02:00 matches nothing. A Monday window of 09:00 to 17:00
                ' matches Monday at 17:00:00 but not Tuesday at 10:00. An empty or missing Times
                ' list matches nothing.
                Return If(Times, New List(Of VNDLineTime)).Any(Function(t) t.DayOfWeek = at.DayOfWeek AndAlso t.StartTime <= at.TimeOfDay AndAlso at.TimeOfDay <= t.EndTime)
            Case Else
                Return False
        End Select
    End Function
End Class

''' <summary>
''' A window on one day of the week, from StartTime to EndTime.
''' </summary>
<DataContract>
Public Class VNDLineTime
    <DataMember> Public Property DayOfWeek As DayOfWeek
    <DataMember> Public Property StartTime As TimeSpan
    <DataMember> Public Property EndTime As TimeSpan
End Class
