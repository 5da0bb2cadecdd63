' Drives an XKeys HID device through the PIEHidDotNet library, mapping the service's numbered
' lines to the device's inputs and outputs. Open must succeed first. It picks the device,
' registers this object for data and error callbacks, builds the input-bit table for the device
' type and the output cache, then requests a report so inputs start with real values. Inputs
' arrive only through HandlePIEHidData, which decodes two report bytes into line states.
' WriteOutputs works out on or off for each output line and sends a command only when that differs
' from what was last sent. ChangeLineState keeps the previous values that GetEvents compares and
' ResetInputLineStates levels.
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports PIEHidDotNet

<DataContract()>
Public Class XKeysDevice
  Inherits DeviceBase3
  Implements PIEHidDotNet.PIEDataHandler, PIEErrorHandler

  ''' <summary>
  ''' Command codes, each written at index 1 of a write report; any arguments follow in bytes 2 and
  ''' 3.
  ''' </summary>
  Private Const XK_SET_LINE_DIRS As Byte = &HA0 ' 160
  Private Const XK_SET_OUTPUTS As Byte = &HB5 ' 181
  Private Const XK_SET_DIGITAL_OUTPUT As Byte = &HB3 ' 179
  Private Const XK_GET_DATA_NOW As Byte = &HB1 ' 177
  Private Const XK_ENABLE_TIMESTAMP As Byte = &HD2 ' 210

  ''' <summary>
  ''' Positions in an input report of the two bytes that HandlePIEHidData turns into 16 input bits.
  ''' </summary>
  Private Const INPUTS_BYTEINDEX1 As Integer = 3
  Private Const INPUTS_BYTEINDEX2 As Integer = 4

  Private Enum XKeysLineStateEnum As Integer
    Off = 0
    [On] = 1
    Flash = 2
  End Enum

  Private _pieDevice As PIEDevice = Nothing
  ''' <summary>
  ''' Starts as an empty array and is sized to the device's read report length in Open.
  ''' </summary>
  Private _readData As Byte()

  Private _deviceType As XKeysApi.XKeysDeviceTypeEnum
  ''' <summary>
  ''' Last on/off value sent for each line index. A line missing from it is written on the next
  ''' WriteOutputs pass. It is created in Open, so WriteOutputs needs a successful Open first.
  ''' </summary>
  Private _lastOutputs As Dictionary(Of Integer, Boolean)
  ''' <summary>
  ''' Pairs of line index and bit position within the 16-bit input mask, built by AssignLineBits for
  ''' the detected device type.
  ''' </summary>
  Private _lineBits As List(Of Tuple(Of Integer, Integer))

  Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
    Get
      Return HardwareDeviceTypeEnum.XKeys
    End Get
  End Property

  Public Sub New()
    ReDim _readData(-1)
  End Sub

  <DataMember()> _
  Public Property XKeysDeviceType As XKeysApi.XKeysDeviceTypeEnum

  Public Overrides Sub Close()
    BRDebug.EnterMethod()
    '
    If _pieDevice IsNot Nothing Then
      _pieDevice.CloseInterface()
    End If
    '
    Logger?.Information("Device Closed")
    '
    BRDebug.ExitMethod()
  End Sub

  Public Overrides Sub ReadInputs()
    ' All inputs are handled by the PIE data callback
  End Sub

  ''' <summary>
  ''' Walks the output lines only. For each, it decides whether the line should be lit now, records
  ''' that through ChangeLineState, and writes to the device only when the value differs from
  ''' _lastOutputs, so repeated calls with unchanged states send nothing.
  ''' </summary>
  Public Overrides Sub WriteOutputs()
    Dim state As Boolean, lineState As HardwareLineStateEnum
    Dim writeBytes As Byte() = GetNewWriteArray()
    writeBytes(1) = XK_SET_OUTPUTS

    For Each theLine As Line In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Output)
      state = False
      state = False
      Select Case theLine.State
        Case HardwareLineStateEnum.Clear
          state = False
          lineState = HardwareLineStateEnum.Clear
        ' A flashing line follows the shared FlashingNowOn phase, so it toggles on the device as
        ' that phase changes between calls.
        Case HardwareLineStateEnum.Flash
          state = FlashingNowOn
          lineState = HardwareLineStateEnum.Flash
        Case HardwareLineStateEnum.Pulse
          Dim nowTicks As Long = Date.Now.Ticks
          ' An expired pulse is cleared here as well as in TurnOffPulses; a PulseEnd equal to now
          ' already counts as expired.
          If theLine.PulseEnd.Ticks - nowTicks <= 0 Then
            theLine.PulseDuration = TimeSpan.Zero               ' Time is up! Turn the line off.
            theLine.PulseEnd = Date.MinValue
            lineState = HardwareLineStateEnum.Clear
            state = False
          Else
            state = True                                        ' Pulse ends in the future so this line should be on
            lineState = HardwareLineStateEnum.Pulse             '   |- Line state is Pulse
          End If
        Case HardwareLineStateEnum.Set
          state = True                                          ' If the line is set on then it must be on!
          lineState = HardwareLineStateEnum.Set                 '   |- Line state is Set
        Case HardwareLineStateEnum.Invalid
          Continue For
      End Select
      ChangeLineState(theLine, state, lineState)

      If Not _lastOutputs.ContainsKey(theLine.LineIndex) OrElse _
      _lastOutputs(theLine.LineIndex) <> state Then
        Select Case theLine.LineIndex
          Case 5 To 12
            writeBytes(2) = theLine.LineIndex - 4
          Case 13 To 14
            writeBytes(2) = theLine.LineIndex - 2
          Case 15 To 16
            writeBytes(1) = XK_SET_DIGITAL_OUTPUT
            writeBytes(2) = theLine.LineIndex - 15
        End Select
        ' ChangeLineState has just set IsOn from state, so this byte is 1 for on and 0 for off.
        writeBytes(3) = If(theLine.IsOn, 1, 0)
        Dim writeResult As Integer = 404
        Dim attempts As Integer = 0
        ' Repeats the write while WriteData returns 404, at most 100 times, so a device that keeps
        ' answering 404 cannot hold the output thread; any other result ends the loop.
        Do While writeResult = 404 AndAlso attempts < 100
          writeResult = _pieDevice.WriteData(writeBytes)
          attempts += 1
        Loop
        _lastOutputs(theLine.LineIndex) = theLine.IsOn
      End If
    Next theLine

  End Sub

  Public Sub HandlePIEHidData(data() As Byte, sourceDevice As PIEDevice) _
  Implements PIEDataHandler.HandlePIEHidData
    Dim inputLines = Me.Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Input).ToList
    Dim states As New BitArray({data(INPUTS_BYTEINDEX1), data(INPUTS_BYTEINDEX2)})

    For Each lineBit In _lineBits
      Dim theLine As Line = inputLines.Where(Function(l) l.LineIndex = lineBit.Item1).FirstOrDefault()
      ' Bits mapped to a line that is not configured as an input are ignored.
      If theLine Is Nothing Then
        Continue For
      End If
      Dim state As Boolean = states(lineBit.Item2)
      ChangeLineState(theLine, state, If(state, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear))
    Next

  End Sub

  ''' <summary>
  ''' Reports library errors both to the device log and to the server log with Error status.
  ''' </summary>
  Public Sub HandlePIEHidError([error] As Integer, sourceDevices As PIEDevice) _
  Implements PIEErrorHandler.HandlePIEHidError
    Logger?.Information($"XKeys Error ({Description}): {[error]}")
    HardwareServer.Instance.AddServerLogEntry(Nothing,
                                              $"XKeys Error: {[error]}", HardwareServerLogEntry.StatusEnum.Error)
  End Sub

  ''' <summary>
  ''' Rebuilds the line-to-bit table from XKeysDeviceType, so it must run after Open has set that
  ''' type. A device type with no case here leaves the table empty, and HandlePIEHidData then
  ''' changes no inputs.
  ''' </summary>
  Private Sub AssignLineBits()
    _lineBits = New List(Of Tuple(Of Integer, Integer))
    Select Case XKeysDeviceType
      Case XKeysApi.XKeysDeviceTypeEnum.GPIO
        _lineBits.Add(New Tuple(Of Integer, Integer)(5, 8))
        _lineBits.Add(New Tuple(Of Integer, Integer)(6, 9))
        _lineBits.Add(New Tuple(Of Integer, Integer)(7, 10))
        _lineBits.Add(New Tuple(Of Integer, Integer)(8, 11))
        _lineBits.Add(New Tuple(Of Integer, Integer)(9, 0))
        _lineBits.Add(New Tuple(Of Integer, Integer)(10, 1))
        _lineBits.Add(New Tuple(Of Integer, Integer)(11, 2))
        _lineBits.Add(New Tuple(Of Integer, Integer)(12, 3))
        _lineBits.Add(New Tuple(Of Integer, Integer)(13, 4))
        _lineBits.Add(New Tuple(Of Integer, Integer)(14, 5))
        _lineBits.Add(New Tuple(Of Integer, Integer)(1, 13))
        _lineBits.Add(New Tuple(Of Integer, Integer)(2, 12))
        _lineBits.Add(New Tuple(Of Integer, Integer)(3, 15))
        _lineBits.Add(New Tuple(Of Integer, Integer)(4, 14))
      Case XKeysApi.XKeysDeviceTypeEnum.XK3
        _lineBits.Add(New Tuple(Of Integer, Integer)(1, 1))
        _lineBits.Add(New Tuple(Of Integer, Integer)(2, 0))
        _lineBits.Add(New Tuple(Of Integer, Integer)(3, 4))
      Case XKeysApi.XKeysDeviceTypeEnum.XK12
        _lineBits.Add(New Tuple(Of Integer, Integer)(1, 1))
        _lineBits.Add(New Tuple(Of Integer, Integer)(2, 0))
        _lineBits.Add(New Tuple(Of Integer, Integer)(3, 3))
        _lineBits.Add(New Tuple(Of Integer, Integer)(4, 2))
        _lineBits.Add(New Tuple(Of Integer, Integer)(5, 5))
        _lineBits.Add(New Tuple(Of Integer, Integer)(6, 4))
        _lineBits.Add(New Tuple(Of Integer, Integer)(7, 7))
        _lineBits.Add(New Tuple(Of Integer, Integer)(8, 6))
        _lineBits.Add(New Tuple(Of Integer, Integer)(9, 9))
        _lineBits.Add(New Tuple(Of Integer, Integer)(10, 8))
        _lineBits.Add(New Tuple(Of Integer, Integer)(11, 11))
        _lineBits.Add(New Tuple(Of Integer, Integer)(12, 10))
    End Select
  End Sub

  ''' <summary>
  ''' Returns True only when a matching device was found. When none is found, nothing is opened and
  ''' _lastOutputs stays unset, so the output and device methods depend on a True result.
  ''' </summary>
  Public Overrides Function Open(ByVal logDir As String) As Boolean
    BRDebug.EnterMethod()

    ' initialise the logs
    InitLog(IO.Path.Combine(logDir, BRGeneral.SanitiseFilename(Description, "") & ".log"))

    ' new subsystem will let this be properly set up
    CanFlash = False
    CanPulse = False

    ' Keeps devices whose product id equals DeviceHandle, on HID usage page &HC and with a 36-byte
    ' write report; the first match is used.
    Dim pieDevices = PIEDevice.EnumeratePIE().Where(Function(d) d.Pid = DeviceHandle _
                                                      AndAlso d.HidUsagePage = &HC _
                                                      AndAlso d.WriteLength = 36).ToList()

    If pieDevices.Count() <> 0 Then
      _pieDevice = pieDevices.Item(0)
      XKeysDeviceType = XKeysApi.XKeyTypeFromPID(_pieDevice.Pid)
      ' The data callback only fires on changed data without timestamps, which fits turning
      ' timestamps off further down.
      _pieDevice.SetupInterface(False)
      _pieDevice.SetDataCallback(Me, DataCallbackFilterType.callOnChangedDataWithoutTimestamp)
      _pieDevice.SetErrorCallback(Me)

      ReDim _readData(0 To _pieDevice.ReadLength - 1)

      _lastOutputs = New Dictionary(Of Integer, Boolean)()

      AssignLineBits()

      ' We never want this
      EnableTimestamp(False)

      ' This has to be done before we try to read the data
      If XKeysDeviceType = XKeysApi.XKeysDeviceTypeEnum.GPIO Then
        SetPinDirections()
      End If

      ' To set initial input states
      GetDataNow()

      HardwareServer.Instance.AddServerLogEntry(Nothing,
                                                $"{Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
      Logger?.Information("Device Opened")
    Else
      HardwareServer.Instance.AddServerLogEntry(Nothing,
                                                $"{Description}: Device failed to open: No XKeys devices found", HardwareServerLogEntry.StatusEnum.Error)
      Logger?.Information("Failed to Open: No XKeys devices found")
    End If

    BRDebug.ExitMethod()
    Return pieDevices.Count > 0
  End Function

  Private Function GetNewReadArray() As Byte()
    Dim readBytes(0 To _pieDevice.ReadLength - 1) As Byte
    Return readBytes
  End Function

  Private Function GetNewWriteArray() As Byte()
    Dim writeBytes(0 To _pieDevice.WriteLength - 1) As Byte
    Return writeBytes
  End Function

  Private Sub SetPinDirections()
    Dim writeResult As Integer
    Dim writeBytes As Byte() = GetNewWriteArray()
    writeBytes(1) = XK_SET_LINE_DIRS

    ' Set the pins for output lines, 0 is output, 1 is input
    ' Only thing that matters is inputs
    Dim theLine As Line = Lines.Where(Function(l) l.LineIndex = 5).FirstOrDefault()
    If theLine IsNot Nothing AndAlso theLine.LineType = HardwareLineTypeEnum.Input Then
      writeBytes(2) = writeBytes(2) Or &H1
    End If
    theLine = Lines.Where(Function(l) l.LineIndex = 6).FirstOrDefault()
    If theLine IsNot Nothing AndAlso theLine.LineType = HardwareLineTypeEnum.Input Then
      writeBytes(2) = writeBytes(2) Or &H2
    End If
    theLine = Lines.Where(Function(l) l.LineIndex = 7).FirstOrDefault()
    If theLine IsNot Nothing AndAlso theLine.LineType = HardwareLineTypeEnum.Input Then
      writeBytes(2) = writeBytes(2) Or &H4
    End If
    theLine = Lines.Where(Function(l) l.LineIndex = 8).FirstOrDefault()
    If theLine IsNot Nothing AndAlso theLine.LineType = HardwareLineTypeEnum.Input Then
      writeBytes(2) = writeBytes(2) Or &H8
    End If
    theLine = Lines.Where(Function(l) l.LineIndex = 9).FirstOrDefault()
    If theLine IsNot Nothing AndAlso theLine.LineType = HardwareLineTypeEnum.Input Then
      writeBytes(3) = writeBytes(3) Or &H1
    End If
    theLine = Lines.Where(Function(l) l.LineIndex = 10).FirstOrDefault()
    If theLine IsNot Nothing AndAlso theLine.LineType = HardwareLineTypeEnum.Input Then
      writeBytes(3) = writeBytes(3) Or &H2
    End If
    theLine = Lines.Where(Function(l) l.LineIndex = 11).FirstOrDefault()
    If theLine IsNot Nothing AndAlso theLine.LineType = HardwareLineTypeEnum.Input Then
      writeBytes(3) = writeBytes(3) Or &H4
    End If
    theLine = Lines.Where(Function(l) l.LineIndex = 12).FirstOrDefault()
    If theLine IsNot Nothing AndAlso theLine.LineType = HardwareLineTypeEnum.Input Then
      writeBytes(3) = writeBytes(3) Or &H8
    End If
    theLine = Lines.Where(Function(l) l.LineIndex = 13).FirstOrDefault()
    If theLine IsNot Nothing AndAlso theLine.LineType = HardwareLineTypeEnum.Input Then
      writeBytes(3) = writeBytes(3) Or &H10
    End If
    theLine = Lines.Where(Function(l) l.LineIndex = 14).FirstOrDefault()
    If theLine IsNot Nothing AndAlso theLine.LineType = HardwareLineTypeEnum.Input Then
      writeBytes(3) = writeBytes(3) Or &H20
    End If
    theLine = Lines.Where(Function(l) l.LineIndex = 15).FirstOrDefault()
    If theLine IsNot Nothing AndAlso theLine.LineType = HardwareLineTypeEnum.Input Then
      writeBytes(3) = writeBytes(3) Or &H40
    End If
    theLine = Lines.Where(Function(l) l.LineIndex = 16).FirstOrDefault()
    If theLine IsNot Nothing AndAlso theLine.LineType = HardwareLineTypeEnum.Input Then
      writeBytes(3) = writeBytes(3) Or &H80
    End If

    ' The write is repeated while it returns 404, for at most 10 attempts; any other result ends
    ' the loop.
    writeResult = 404
    Dim retries As Integer = 0
    Do While writeResult = 404 AndAlso retries < 10
      writeResult = _pieDevice.WriteData(writeBytes)
      retries += 1
    Loop

  End Sub

  ''' <summary>
  ''' Byte 2 is 1 to turn timestamps on and stays 0 to turn them off.
  ''' </summary>
  Private Sub EnableTimestamp(enable As Boolean)
    Dim writeResult As Integer
    Dim writeBytes As Byte() = GetNewWriteArray()
    writeBytes(1) = XK_ENABLE_TIMESTAMP
    If enable = True Then
      writeBytes(2) = 1
    End If
    writeResult = 404
    Dim retries As Integer = 0
    Do While writeResult = 404 AndAlso retries < 10
      writeResult = _pieDevice.WriteData(writeBytes)
      retries += 1
    Loop
  End Sub

  ''' <summary>
  ''' Only asks the device for a report. The answer arrives later through HandlePIEHidData, which
  ''' sets the input lines.
  ''' </summary>
  Private Sub GetDataNow()
    Dim writeResult As Integer
    Dim writeBytes As Byte() = GetNewWriteArray()
    writeBytes(1) = XK_GET_DATA_NOW
    writeResult = 404
    Dim retries As Integer = 0
    Do While writeResult = 404 AndAlso retries < 10
      writeResult = _pieDevice.WriteData(writeBytes)
      retries += 1
    Loop
  End Sub

  ''' <summary>
  ''' Yields an additionalParameters element with empty content. SetAdditionalParametersXml accepts
  ''' any node and returns True, so this device keeps no extra parameters.
  ''' </summary>
  Public Overrides Function GetAdditionalParametersXml() As XElement
    Dim element As New XElement("additionalParameters")
    element.Add("")
    Return element
  End Function

  Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Return a list of the events for the lines whose state has changed.
  ''' </summary>
  Public Overrides Function GetEvents() As System.Collections.Generic.List(Of HardwareEvent)
    Dim events As New List(Of HardwareEvent)
    '
    For Each theLine In Lines.Select(Function(l) l)
      ' VB evaluates the comparisons left to right, so each half reads as (a = b) = False, meaning
      ' the value changed. A line gets an event when IsOn or State differs from its previous
      ' value, and keeps getting one until ResetInputLineStates copies current into previous.
      If theLine.IsOn = theLine.WasOn = False Or _
            theLine.State = theLine.PreviousState = False Then
        events.Add(New HardwareEvent(Me, theLine, ServerInfo))
      End If
    Next
    Return events
  End Function

  ''' <summary>
  ''' Copies current values into previous ones for every line, outputs included, so GetEvents
  ''' reports nothing until the next ChangeLineState.
  ''' </summary>
  Protected Friend Overrides Sub ResetInputLineStates()
    For Each theLine In Lines
      theLine.WasOn = theLine.IsOn
      theLine.PreviousState = theLine.State
    Next
  End Sub

  ''' <summary>
  ''' Saves the old values and stores the new ones only when the on/off value or the state differs,
  ''' returning True in that case. It returns False when nothing changed or the line is null. The
  ''' saved old values are what GetEvents compares against.
  ''' </summary>
  Public Overrides Function ChangeLineState(ByRef theLine As Line, ByVal nowIsOn As Boolean, ByVal newState As HardwareLineStateEnum) _
  As Boolean
    Dim result As Boolean = False
    If theLine IsNot Nothing Then
      With theLine
        If (nowIsOn = .IsOn) = False Or (newState = .State) = False Then
          .WasOn = .IsOn
          .PreviousState = .State
          .IsOn = nowIsOn
          .State = newState
          result = True
          Logger?.Information("Line {Line} changed to {State}", .LineIndex, .State)
        End If
      End With
    End If
    Return result
  End Function

  ''' <summary>
  ''' Clears pulse lines whose end time has strictly passed. Unlike WriteOutputs, it leaves PulseEnd
  ''' and PulseDuration as they are.
  ''' </summary>
  Public Overrides Sub TurnOffPulses()
    For Each theLine In Lines
      If theLine.State = HardwareLineStateEnum.Pulse Then
        If theLine.PulseEnd < Microsoft.VisualBasic.DateAndTime.Now Then
          ChangeLineState(theLine, False, HardwareLineStateEnum.Clear)
        End If
      End If
    Next
  End Sub

End Class
