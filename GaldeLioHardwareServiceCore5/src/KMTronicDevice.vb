' Drives an eight-relay KMTronic switch board over either a serial port or UDP, with each relay
' held as an output line in the states clear, set, flash or pulse. Open picks the transport from
' KMTronicDeviceType and must come before ReadInputs and WriteOutputs, which use the serial port
' or UDP client it creates. ReadInputs queries the board once per open to seed the lines and
' mLastState. WriteOutputs then turns the line states into an 8-bit mask and sends it only when it
' differs from mLastState. ChangeLineState saves WasOn and PreviousState, which GetEvents compares
' and the Reset methods copy forward.
Imports System.Drawing
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml.Linq

''' <summary>
''' KMTronic USB/LAN Switch Board Device Definition
''' </summary>
<DataContract, DebuggerDisplay("Type:{KMTronicDeviceType}")> Public Class KMTronicDevice
  Inherits DeviceBase

  ''' <summary>
  ''' USB and Console share value 0, and LAN, UDP and Network share 1, so the Select Case branches
  ''' on USB and LAN also match their aliases; any other value matches neither branch, so Open
  ''' leaves the device closed.
  ''' </summary>
  Public Enum DeviceTypeEnum
    USB = 0
    Console = 0
    LAN = 1
    UDP = 1
    Network = 1
  End Enum

  <DataMember> Public Property KMTronicDeviceType As DeviceTypeEnum = DeviceTypeEnum.USB
  <DataMember> Public Property PortName As String = ""

  <DataMember> Public Property LanIPAddress As String = "10.1.100.101"
  <DataMember> Public Property LanUdpSourcePort As Integer = 12345
  <DataMember> Public Property LanUdpDestinationPort As Integer = 12345

  Private Const PAYLOAD_INDEX As Integer = 2
  Private _SerialPort As SerialPort
  Private _UdpClient As UdpClient
  ''' <summary>
  ''' Bit n-1 stands for relay n; this holds the last mask read from or sent to the board, and
  ''' WriteOutputs compares against it to skip redundant sends.
  ''' </summary>
  Private mLastState As Byte
  Private _IsOpen As Boolean
  Private mHaveReadOutputStates As Boolean
  Private mLanRemoteEndPoint As IPEndPoint

  Public Sub New()
    '      ____ ___  ___ ___ _ 
    '     /_  // _ \/ __|_  // |
    '      / // , _/\__ \/_ </_/ 
    '     /_//_/|_|/___/___(_)   
    '                            
    ' Constructor which defines the default parameters for this hardware type.
    ' Nothing should be assumed about anything set up to be at default values.

    ___BRDebug.EnterMethod()

    Description = "KMTronic Device"

    InputLineCount = 0
    ExtraInputLineCount = 0

    OutputLineCount = 8
    ExtraOutputLineCount = 0

    Dim theLine As Line

    ' ReadInputs and WriteOutputs index these as Lines(InputLineCount + lineNumber - 1), which
    ' with InputLineCount 0 addresses list position lineNumber - 1.
    For i As Integer = 1 To OutputLineCount
      theLine = New Line
      theLine.LineType = HardwareLineTypeEnum.Output
      theLine.ActiveLow = False
      theLine.Available = True
      With theLine
        .Color = Color.FromArgb(97, 132, 62).ToArgb
        .Description = "Output Line " & i
        .LineIndex = i
      End With
      Lines.Add(theLine)
    Next

    ___BRDebug.ExitMethod()
  End Sub

  <DataMember> Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
    Get
      Return HardwareDeviceTypeEnum.KMTronic
    End Get
  End Property

  Public Overrides Sub Close()
    ___BRDebug.EnterMethod()

    Select Case KMTronicDeviceType
      Case DeviceTypeEnum.USB
        CloseUsb()
      Case DeviceTypeEnum.LAN
        CloseLan()
    End Select

    ' Cleared even when closing failed or the type matched neither branch, so the next Open builds
    ' a fresh port or client.
    _IsOpen = False

    Logger?.Information("Device Closed")

    ___BRDebug.ExitMethod()
  End Sub

  Private Sub CloseLan()
    Try
      _UdpClient?.Close()
    Catch ex As Exception
      Logger?.Error(ex, "Failed to close LAN device: {Exception}")
    End Try
  End Sub

  Private Sub CloseUsb()
    Try
      _SerialPort?.Close()
    Catch ex As Exception
      Logger?.Error(ex, "Failed to close Serial device: {Exception}")
    End Try
  End Sub

  Public Overrides Function Open(ByVal logDir As String) As Boolean
    ' A second call while open neither reopens nor resets HaveReadOutputStates.
    If _IsOpen Then Return True
    InitLog(IO.Path.Combine(logDir, ___BRGeneral.SanitiseFilename(Description, "") & ".log"))

    ___BRDebug.EnterMethod()
    CanFlash = True
    CanPulse = True
    ' Makes ReadInputs query the board once after this open, so line states and mLastState match
    ' the relays before the first write.
    HaveReadOutputStates = False

    Select Case KMTronicDeviceType
      Case DeviceTypeEnum.USB
        _IsOpen = OpenUsb()
      Case DeviceTypeEnum.LAN
        _IsOpen = OpenLan()
    End Select

    If _IsOpen Then
      HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
      Logger?.Information("Device Opened")
    End If

    ___BRDebug.ExitMethod()

    Return _IsOpen
  End Function

  Private Function OpenLan() As Boolean
    'Open the LAN Device
    Dim result As Boolean = False

    '  ___                       _     _      
    ' / __|___ _ _  _ _  ___ __ | |_  (_)_ _  
    '| (__/ _ \ ' \| ' \/ -_) _||   \ | | ' \ 
    ' \___\___/_||_|_||_\___\__||_||_|/|_||_|
    '                              |__/   

    Try
      ' IPAddress.Parse throws on a malformed address and UdpClient throws if the local port is
      ' taken; both end in the catch and return False.
      mLanRemoteEndPoint = New IPEndPoint(IPAddress.Parse(LanIPAddress), LanUdpDestinationPort)
      ' Binding to LanUdpSourcePort fixes the local port that replies arrive on; the same client
      ' both sends and receives.
      _UdpClient = New UdpClient(LanUdpSourcePort)

      result = True

    Catch ex As Exception
      HardwareServer.Instance.AddServerLogEntry(Nothing, $"Failed to open KMTronic LAN device on local UDP port {LanUdpSourcePort}: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
      Logger?.Error(ex, "Failed to open LAN device: {Exception}")
    End Try

    Return result
  End Function

  Private Function OpenUsb() As Boolean
    ___BRDebug.EnterMethod()

    '   _    _ ___ ___ 
    '  | |  | / __| _ )
    '  | |__| \__ \ _ \
    '  |____|_|___/___/

    Dim result As Boolean

    Try
      _SerialPort = New SerialPort
      With _SerialPort
        .BaudRate = 9600
        .Parity = Parity.None
        .DataBits = 8
        .StopBits = StopBits.One
      End With
      _SerialPort.PortName = PortName
      ' With 50 ms timeouts a silent board raises TimeoutException in ReadInputs or WriteOutputs,
      ' where it is caught and logged, rather than blocking.
      _SerialPort.ReadTimeout = 50
      _SerialPort.WriteTimeout = 50
      _SerialPort.Open()
      result = True
    Catch ex As Exception
      ___BRDebug.AppendException(DebugMode.Normal, ex)
      HardwareServer.Instance.AddServerLogEntry(Nothing, $"Failed to open KMTronic USB device: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
      Logger?.Error(ex, "Failed to open USB device: {Exception}")
      result = False
    End Try
    ___BRDebug.ExitMethod()

    Return result
  End Function

  Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean
    Dim result As Boolean = False
    If theLine Is Nothing Then Return False

    With theLine
      '   ___   ___  _  _ __   _____   _____ _  _  ___ 
      '  / _ \ / _ \| \| |\ \ / /   \ / /   | \| |/ __|
      ' | (_) | (_) | .` | \ V /| |) | || |  | .` | (_ |
      '  \__\_\\___/|_|\_|  \_/ |___/ \__/___|_|\_|\___|
      '
      ' ChangeState 
      '

      If nowIsOn <> .IsOn Or newState <> .State Then
        ' The old values are saved before being overwritten, so GetEvents can see the change; if
        ' nothing differs, WasOn and PreviousState are left alone and False is returned.
        .WasOn = .IsOn
        .PreviousState = .State
        .IsOn = nowIsOn
        .State = newState

        result = True
        Logger?.Information("Line {Line} changed to {State}", .LineIndex, .State)
      End If
    End With

    Return result
  End Function

  Public Overrides Function GetAdditionalParametersXml() As XElement
    'Setup contains the COMM port

    Dim returnValue As New XElement(XName.Get("additionalParameters"))
    ' The type is stored as its integer, 0 or 1, which Enum.TryParse in SetAdditionalParametersXml
    ' accepts back.
    returnValue.Add(New XElement(XName.Get("deviceType"), CInt(KMTronicDeviceType)))
    ' Text values go in CDATA so any characters in a port name or address survive.
    returnValue.Add(New XElement(XName.Get("portName"), New XCData(PortName)))
    returnValue.Add(New XElement(XName.Get("lanIpAddress"), New XCData(LanIPAddress)))
    returnValue.Add(New XElement(XName.Get("lanUdpSourcePort"), LanUdpSourcePort))
    returnValue.Add(New XElement(XName.Get("lanUdpDestinationPort"), LanUdpDestinationPort))

    Return returnValue
  End Function

  Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
    If node Is Nothing Then Return False

    ___BRDebug.EnterMethod()

    '     _    _    _ _           _    ___     _                          _            
    '    /_\  __| |__| |_ __ _ __(_)__|_ _|_ _| |_ ___ _ _ _ __  __ _ _ _(_)___ _ _  ___
    '   / _ \/ _` / _` | '_ (_-< / _/ -_) '_|  _/ -_) '_| '_ \/ _` | '_| / _ \ ' \(_-<
    '  /_/ \_\__,_\__,_| .__/__/_\__\___|_|  \__\___|_| | .__/\__,_|_| |_\___/_||_/__/
    '                  |_|                              |_|                            

    Dim result As Boolean

    Try
      Dim devType As DeviceTypeEnum

      ' If deviceType is missing, ElementAtOrDefault yields Nothing and reading Value throws,
      ' ending in the catch; an unparsable value only keeps the current type.
      If [Enum].TryParse(Of DeviceTypeEnum)(If(node.Descendants(XName.Get("deviceType")).ElementAtOrDefault(0).Value, ""), devType) Then

        KMTronicDeviceType = devType

      End If

      ' Each later element is required; values assigned before a missing element or a non-numeric
      ' port (CInt throws) keep their new values even though False is returned.
      PortName = node.Descendants(XName.Get("portName")).ElementAtOrDefault(0).Value

      LanIPAddress = node.Descendants(XName.Get("lanIpAddress")).ElementAtOrDefault(0).Value
      LanUdpSourcePort = CInt(node.Descendants(XName.Get("lanUdpSourcePort")).ElementAtOrDefault(0).Value)
      LanUdpDestinationPort = CInt(node.Descendants(XName.Get("lanUdpDestinationPort")).ElementAtOrDefault(0).Value)

      result = True
    Catch ex As Exception
      result = False
    End Try

    ___BRDebug.ExitMethod()

    Return result
  End Function

  Public Overrides Function GetEvents() As List(Of HardwareEvent)
    '   ___     _     _             _    _ ___                _      
    '  / __|___| |_  | |_  __ _ _ _| |__| | __|_ _____ _ _ __| |_ ___
    ' | (_ / -_)  _| | ' \/ _` | '_| / _` | _|\ V / -_) ' \/ _|  _(_-<
    '  \___\___|\__| |_||_\__,_|_| |_\__,_|___|\_/\___|_||_\__|\__/__/
    '
    ' Scan for changes in state

    Dim events As New List(Of HardwareEvent)

    'Check each line to see if it's changed state, if so create an event

    For Each theLine In (From l In Lines)
      'generate event for this line
      With theLine
        ' A line reports an event while its current values differ from its saved previous ones, so
        ' the same change is reported on every call until the previous values are brought in line,
        ' as the Reset methods do.
        If .IsOn <> .WasOn Or .State <> .PreviousState Then
          Dim anEvent As New HardwareEvent(Me, theLine, ServerInfo)
          events.Add(anEvent)
        End If
      End With
    Next

    Return events
  End Function

  Public Overrides Sub ReadInputs()
    '  ___               _            
    ' | _ \___ __ _ __| |            
    ' |   / -_) _` / _` |            
    ' |_|_\___\__,_\__,_|            
    '  _____      _         _        
    ' |_   _|__  | |__ _ __| |___ ___
    '   | |/ _ \ | / _` / _` / -_|_-<
    '   |_|\___/ |_\__,_\__,_\___/__/
    '                                
    If HaveReadOutputStates Then Return

    ' Runs once per open, because HaveReadOutputStates is set after the first attempt even when no
    ' reply came; an exception skips setting it, so that case retries on the next call.
    Select Case KMTronicDeviceType
      Case DeviceTypeEnum.LAN
        Try
          ' Sent as six ASCII characters; the reply is read below as eight characters, one per
          ' relay.
          Dim bytesToSend As Byte() = Encoding.ASCII.GetBytes("FF0000")
          Dim bytesReceived As Byte() = Nothing
          Dim byteResult As Boolean

          _UdpClient.Send(bytesToSend, bytesToSend.Length, mLanRemoteEndPoint)
          ' The callback runs on another thread and sets byteResult and bytesReceived through the
          ' lambda's closure; EndReceive also overwrites mLanRemoteEndPoint with the sender's
          ' endpoint.
          _UdpClient.BeginReceive(New AsyncCallback(Sub(ar As IAsyncResult)
                                                      Try
                                                        bytesReceived = _UdpClient.EndReceive(ar, mLanRemoteEndPoint)
                                                        byteResult = True
                                                      Catch receiveEx As Exception
                                                      End Try
                                                    End Sub), Nothing)

          ' Wait up to 50ms for a response
          Dim sW As Stopwatch = Stopwatch.StartNew
          ' Busy-waits for about 50 ms at most; if the reply comes later the loop ends with
          ' byteResult False and the lines are left unchanged.
          While sW.ElapsedMilliseconds <= 50
            If byteResult Then Exit While
          End While

          If byteResult AndAlso bytesReceived IsNot Nothing AndAlso bytesReceived.Length <> 0 Then
            'If the response is valid update the output lines
            Dim responseBuffer(7) As Byte
            Dim readState As Byte

            ' The first eight bytes are read as ASCII characters, one per relay in order; CBool
            ' turns "1" into True and "0" into False.
            Array.Copy(bytesReceived, responseBuffer, 8)
            Dim s As String = Encoding.ASCII.GetString(responseBuffer)

            For lineNumber As Integer = 1 To OutputLineCount
              Dim theLine As Line = Lines(InputLineCount + lineNumber - 1)
              Dim lineIsOn As Boolean = CBool(s.Substring(lineNumber - 1, 1))
              Dim newState As HardwareLineStateEnum = If(lineIsOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)
              ChangeLineState(theLine, lineIsOn, newState)

              ' Builds the same bit layout WriteOutputs uses: relays 1 and 4 on gives 1 Or 8 = 9.
              If lineIsOn Then readState = readState Or CByte(2 ^ (lineNumber - 1))
            Next

            ' Storing the read mask means WriteOutputs sends nothing until a line's requested
            ' state differs from what the board reported.
            mLastState = readState
          Else
            'No new info so do nothing
          End If
          HaveReadOutputStates = True

        Catch ex As Exception
          Logger?.Error(ex, "Failed to read LAN inputs: {Exception}")
        End Try

      Case DeviceTypeEnum.USB

        'Request the module status from the relay board; it answers with one byte per relay,
        'a non-zero byte meaning the relay is on

        Dim reportOut As Byte() = {&HFF, &H9, &H0}

        Try
          _SerialPort.Write(reportOut, 0, reportOut.Length)
          Dim reportInBuff(7) As Byte
          Dim readState As Byte

          ' A read shorter than eight bytes counts as no new info, while a timeout throws into the
          ' catch.
          If _SerialPort.Read(reportInBuff, 0, 8) = 8 Then
            For lineNumber As Integer = 1 To OutputLineCount
              Dim theLine As Line = Lines(InputLineCount + lineNumber - 1)
              Dim lineIsOn As Boolean = reportInBuff(lineNumber - 1) <> 0
              Dim newState As HardwareLineStateEnum = If(lineIsOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)
              ChangeLineState(theLine, lineIsOn, newState)

              If lineIsOn Then readState = readState Or CByte(2 ^ (lineNumber - 1))
            Next

            mLastState = readState
          Else
            'No new info so do nothing
          End If
          HaveReadOutputStates = True

        Catch ex As Exception
          Logger?.Error(ex, "Failed to read USB inputs: {Exception}")
        End Try

    End Select

  End Sub

  Public Overrides Sub WriteOutputs()
    '  __      __ _ _       ___         _               _ 
    '  \ \    / /(_| )___  / _ \ _  _  | |_  _ __  _  _| |_
    '   \ \/\/ / | |/(_-< | (_) | || | |  _|| '_ \| || |  _|
    '    \_/\_/  |_| /__/  \___/  \_,_|  \__|| .__/ \_,_|\__|
    '                                        |_|             
    ' Write the outputs to the device

    Dim newLineState As Boolean
    Dim newState As HardwareLineStateEnum
    Dim newValue As Byte

    ' Each output line is resolved to an on/off level and a bit in newValue, which starts at 0 on
    ' every call because it is a fresh local.
    For lineNumber As Integer = 1 To OutputLineCount
      Dim theLine As Line = Lines(InputLineCount + lineNumber - 1)

      newLineState = False

      Select Case theLine.State
        Case HardwareLineStateEnum.Clear
          newLineState = False
          newState = HardwareLineStateEnum.Clear
        Case HardwareLineStateEnum.Flash
          ' FlashingNowOn supplies the current phase, so a flashing line's bit toggles between
          ' calls and a send happens on each toggle.
          newLineState = FlashingNowOn
          newState = HardwareLineStateEnum.Flash
        Case HardwareLineStateEnum.Pulse 'If the line is pulsed
          Dim elapsed As Long = DateTime.Now.Ticks
          ' Ticks left until PulseEnd; at or below zero the pulse is over, its timing is reset and
          ' the line becomes Clear, otherwise it stays on as a pulse.
          Dim remaining As Long = theLine.PulseEnd.Ticks - elapsed
          If remaining <= 0 Then
            theLine.PulseDuration = TimeSpan.Zero
            theLine.PulseEnd = DateTime.MinValue
            newState = HardwareLineStateEnum.Clear
            newLineState = False
          Else
            newLineState = True
            newState = HardwareLineStateEnum.Pulse
          End If

        Case HardwareLineStateEnum.Set
          newLineState = True
          newState = HardwareLineStateEnum.Set
      End Select

      ' ActiveLow inverts the bit: an active-low line that is on leaves its bit 0, and one that is
      ' off sets it.
      If newLineState Then
        'line is true or on
        If Not theLine.ActiveLow Then newValue = newValue Or CByte(2 ^ (lineNumber - 1))
      Else
        'Line is false or off
        If theLine.ActiveLow Then newValue = newValue Or CByte(2 ^ (lineNumber - 1))
      End If

      ' Records the resolved level and state, so an expired pulse becoming Clear shows up as a
      ' change for GetEvents.
      ChangeLineState(theLine, newLineState, newState)
    Next

    ' Skips the send when the board already holds this mask, as known from the last read or
    ' successful write.
    If newValue <> mLastState Then

      Select Case KMTronicDeviceType
        Case DeviceTypeEnum.LAN
          ' FFE0xx where xx are hex values to set each byte
          Dim command = "FFE0" & CByte(newValue).ToString("X2")
          ___BRDebug.Append($"Writing '{command}' to KMTronic LAN device", DebugMode.Normal, DebugIndent.None)

          Dim bytesToSend As Byte() = Encoding.ASCII.GetBytes(command)
          Try
            _UdpClient.Send(bytesToSend, bytesToSend.Length, mLanRemoteEndPoint)

          Catch ex As Exception
            Logger?.Error(ex, "Failed to write LAN outputs: {Exception}")
            ' mLastState keeps the mask last sent, so the next call sends this one again.
            Exit Sub
          End Try

        Case DeviceTypeEnum.USB

          'Set all relays at once from the current state of the outputs

          Const PacketHeader As String = "FF0A + "
          ' Used only for the debug text; with mask 5 it reads "FF0A + 101", while the board
          ' receives the three bytes FF, 0A, 05.
          Dim outputs As String = PacketHeader & Convert.ToString(newValue, 2)

          ___BRDebug.Append($"Writing '{outputs}' to KMTronic USB device", DebugMode.Normal, DebugIndent.None)

          Dim reportOut As Byte() = {&HFF, &HA, newValue}

          Try
            _SerialPort.Write(reportOut, 0, reportOut.Length)
          Catch ex As Exception
            Logger?.Error(ex, "Failed to write USB outputs: {Exception}")
            ' mLastState keeps the mask last sent, so the next call sends this one again.
            Exit Sub
          End Try
      End Select
    End If

    ' Reached after a successful send, when nothing needed sending, or when the type matched
    ' neither branch.
    mLastState = newValue
  End Sub

  Protected Friend Overrides Sub ResetInputLineStates()
    ' The constructor creates only output lines, so with those alone this loop finds nothing.
    For Each theLine In (From l In Lines Where l.LineType = HardwareLineTypeEnum.Input)
      theLine.WasOn = theLine.IsOn
      theLine.PreviousState = theLine.State
    Next
  End Sub

  Protected Friend Overrides Sub ResetOutputLineStates()
    ' Copying current values into previous ends the change window, so GetEvents stops reporting
    ' these lines until they change again.
    For Each theLine In (From l In Lines Where l.LineType = HardwareLineTypeEnum.Output)
      theLine.WasOn = theLine.IsOn
      theLine.PreviousState = theLine.State
    Next
  End Sub

  Public Overrides Sub TurnOffPulses()
    For Each theLine In Lines
      'If the line is pulsed
      If theLine.State = HardwareLineStateEnum.Pulse AndAlso theLine.PulseEnd < Now Then
        ChangeLineState(theLine, False, HardwareLineStateEnum.Clear)
      End If
    Next
  End Sub

End Class
