' Drives an Advantech DAQNavi digital I/O card through the DaqNaviDevices helper, mapping each
' 8-bit port onto the device's numbered Line objects. Open must run first, because it starts the
' log and creates the per-port cache that WriteOutputs uses to skip unchanged writes. ReadInputs
' and WriteOutputs pass new values through ChangeLineState, which keeps the prior IsOn and State
' in WasOn and PreviousState. GetEvents reports each line where those pairs differ, and the Reset
' methods copy current values into previous ones so a change is not reported twice. Input lines
' are numbered from 1, and output lines are numbered straight after them.
Imports System.Runtime.Serialization
Imports GaldeLio.Common5

<DataContract()>
Public Class DAQNaviDevice
    Inherits DeviceBase

    ''' <summary>
    ''' Holds the last byte written to each port, keyed by port number. A port that is not in it
    ''' gets -1, which no byte from 0 to 255 equals, so the first write to each port always goes
    ''' out.
    ''' </summary>
    Private mLastPortValue As Dictionary(Of Integer, Integer)

    Public Sub New()
        MyBase.New()

        Description = "Advantech DAQNavi Device"
    End Sub

    Public Overrides Function Open(logDir As String) As Boolean

        ' The log file is named after the sanitised Description, and Logger stays Nothing until
        ' InitLog runs.
        InitLog(System.IO.Path.Combine(logDir, ___BRGeneral.SanitiseFilename(Me.Description, "") & ".log"))

        CanFlash = True
        CanPulse = True
        mLastPortValue = New Dictionary(Of Integer, Integer)()

        ' A failure here is logged to the server and device logs but not rethrown, and Open still
        ' returns True.
        Try
            DaqNaviDevices.GetDeviceInfo(Me)
            HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device opened", Description), HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")
        Catch ex As Exception
            HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Failed to open Device: {1}", Description, ex.Message), HardwareServerLogEntry.StatusEnum.Error)
            Logger?.Error(ex, "Failed to open: {Exception}")
        End Try

        Return True
    End Function

    Public Overrides Sub Close()

        Logger?.Information("Device Closed")
    End Sub

    Public Overrides ReadOnly Property Type() As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.AdvantechDAQNavi
        End Get
    End Property

    Public Overrides Function GetAdditionalParametersXml() As System.Xml.Linq.XElement

        Dim node As New System.Xml.Linq.XElement(System.Xml.Linq.XName.Get("additionalParameters", ""))

        ' Adding empty text makes the element serialise with an end tag rather than as a
        ' self-closing element.
        node.Add("")

        Return node
    End Function

    Public Overrides Function SetAdditionalParametersXml(node As System.Xml.Linq.XElement) As Boolean
        Return True
    End Function

    Public Overrides Function GetEvents() As List(Of HardwareEvent)
        Dim ret As New List(Of HardwareEvent)()

        For Each currentLine As Line In (From l As Line In Me.Lines Select l)
            ' Or evaluates both sides, so a line counts as changed if either its on flag or its
            ' state differs from the saved previous value.
            If (currentLine.IsOn <> currentLine.WasOn) Or (currentLine.State <> currentLine.PreviousState) Then
                ret.Add(New HardwareEvent(Me, currentLine, Me.ServerInfo))

            End If
        Next

        Return ret
    End Function

    Public Overrides Sub ReadInputs()
        Dim port As Double
        Dim i, result As Integer
        Dim inputs As Byte
        Dim states As BitArray
        Dim lineIndex As Integer
        Dim theLine As Line
        Dim isOn As Boolean
        Dim newState As HardwareLineStateEnum


        ' port is a Double and the bound uses floating division. With 16 input lines the bound is
        ' 16 / 8 - 1 = 1, so ports 0 and 1 are read.
        For port = 0 To Me.InputLineCount / 8 - 1

            result = DaqNaviDevices.Read(Me.DeviceHandle, port, inputs)

            states = New BitArray(New Byte() {inputs})

            For i = 0 To 8 - 1

                ' Input line indexes start at 1. For example, port 1, bit 3 gives 1 * 8 + 3 + 1 =
                ' 12.
                lineIndex = port * 8 + i + 1

                theLine = (From l As Line In Me.Lines Where l.LineType = HardwareLineTypeEnum.Input AndAlso l.LineIndex = lineIndex).FirstOrDefault()

                If theLine IsNot Nothing Then
                    isOn = states.[Get](i)

                    ' An ActiveLow line reads as on when its bit is 0.
                    If theLine.ActiveLow Then
                        isOn = Not isOn
                    End If

                    newState = If(isOn, HardwareLineStateEnum.[Set], HardwareLineStateEnum.Clear)

                    ' Only a line that actually changed has its previous values overwritten, so
                    ' GetEvents picks it up.
                    Me.ChangeLineState(theLine, isOn, newState)
                End If
            Next
        Next
    End Sub

    Public Overrides Sub WriteOutputs()
        Dim port As Integer
        Dim i As Integer
        Dim result As Integer
        Dim outputs As Integer
        Dim mask As Integer
        Dim shouldBeOn As Boolean
        Dim newState As HardwareLineStateEnum

        ' The output byte is built one port at a time, and mask steps through 1, 2, 4 ... 128 as i
        ' runs from 1 to 8.
        For port = 0 To OutputLineCount / 8 - 1
            outputs = 0
            mask = 1
            For i = 1 To 8
                For Each l As Line In (From ln As Line In Lines Where ln.LineType = HardwareLineTypeEnum.Output AndAlso ln.State <> HardwareLineStateEnum.Invalid)
                    If l.LineIndex = InputLineCount + port * 8 + i Then

                        shouldBeOn = False

                        Select Case l.State
                            Case HardwareLineStateEnum.Clear
                                shouldBeOn = False
                                newState = HardwareLineStateEnum.Clear
                            Case HardwareLineStateEnum.Flash
                                ' Every flashing line follows the one shared FlashingNowOn toggle,
                                ' so they all switch together.
                                shouldBeOn = FlashingNowOn
                                newState = HardwareLineStateEnum.Flash
                            Case HardwareLineStateEnum.Pulse
                                Dim nowTicks As Long
                                nowTicks = DateTime.Now.Ticks
                                ' Once PulseEnd is reached, the pulse timing fields go back to
                                ' their defaults and the line becomes Clear.
                                If l.PulseEnd.Ticks - nowTicks <= 0 Then
                                    l.PulseDuration = Nothing
                                    l.PulseEnd = Nothing
                                    shouldBeOn = False
                                    newState = HardwareLineStateEnum.Clear
                                Else
                                    shouldBeOn = True
                                    newState = HardwareLineStateEnum.Pulse
                                End If
                            Case HardwareLineStateEnum.[Set]
                                shouldBeOn = True
                                newState = HardwareLineStateEnum.[Set]
                        End Select

                        ' For an ActiveLow line the bit is set when the line should be off.
                        If shouldBeOn Then
                            If Not l.ActiveLow Then
                                outputs = outputs Or mask
                            End If
                        Else
                            If l.ActiveLow Then
                                outputs = outputs Or mask
                            End If
                        End If
                        Me.ChangeLineState(l, shouldBeOn, newState)
                        ' Only the first matching line sets this bit.
                        Exit For
                    End If
                Next
                mask = mask * 2
            Next

            If Not Me.mLastPortValue.ContainsKey(port) Then
                Me.mLastPortValue.Add(port, -1)
            End If

            ' The port is written only when its byte has changed. A failed write (non-zero) keeps
            ' the old byte, so the next call writes the port again.
            If outputs <> Me.mLastPortValue(port) Then
                result = DaqNaviDevices.Write(Me.DeviceHandle, port, outputs)
            End If

            If result = 0 Then Me.mLastPortValue(port) = outputs
        Next
    End Sub

    Protected Friend Overrides Sub ResetInputLineStates()
        For Each l As Line In (From ln As Line In Me.Lines Where ln.LineType = HardwareLineTypeEnum.Input)
            ' Copying current values into previous ones clears the change that GetEvents reported.
            l.WasOn = l.IsOn
            l.PreviousState = l.State
        Next
    End Sub

    Protected Friend Overrides Sub ResetOutputLineStates()
        For Each l As Line In (From ln As Line In Me.Lines Where ln.LineType = HardwareLineTypeEnum.Output)
            l.WasOn = l.IsOn
            l.PreviousState = l.State
        Next
    End Sub

    Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean

        Dim hasChanged As Boolean = False

        If theLine IsNot Nothing Then
            With theLine
                ' When neither value differs nothing is updated and False is returned, so
                ' rereading an unchanged input leaves WasOn and PreviousState as they were.
                If (nowIsOn <> .IsOn) Or (newState <> .State) Then

                    .WasOn = .IsOn
                    .PreviousState = .State
                    .IsOn = nowIsOn
                    .State = newState
                    hasChanged = True
                    Logger?.Information("Line {Line} changed to {State}", .LineIndex, .State)
                End If
            End With
        End If

        Return hasChanged
    End Function

    Public Overrides Sub TurnOffPulses()
        For Each l As Line In Me.Lines
            ' Uses the local clock, the same time base that WriteOutputs checks PulseEnd against.
            If l.State = HardwareLineStateEnum.Pulse AndAlso l.PulseEnd < Now Then
                Me.ChangeLineState(l, False, HardwareLineStateEnum.Clear)
            End If
        Next
    End Sub
End Class
