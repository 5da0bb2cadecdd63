' Presents a Windows multimedia joystick as a set of input lines for the hardware server. Open
' checks the device with joyGetDevCapsW and logs the result. ReadInputs polls joyGetPosEx and
' writes button bits, POV direction and near-full axis deflections into Lines through
' ChangeLineState, which keeps each line's previous values. GetEvents reports lines whose current
' values differ from those previous values, and ResetInputLineStates copies current into previous
' so the same change is not reported twice. Outputs, flashing and pulsing do nothing here.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Xml.Linq

<DataContract()> _
Public Class JoystickDevice
    Inherits DeviceBase

#Region "Device Open and Close"
    Public Sub New()
        Description = "Joystick Device"


        ' No output lines are declared; WriteOutputs and TurnOffPulses are empty.
        OutputLineCount = 0
        ExtraOutputLineCount = 0
    End Sub

    Public Overrides Function Open(ByVal logDir As String) As Boolean
        ' The log file is named from the sanitised Description and placed in logDir.
        InitLog(Path.Combine(logDir, $"{___BRGeneral.SanitiseFilename(Description)}.log"))

        Dim ret As UInteger
        CanFlash = False
        CanPulse = False

        Dim caps As New modJoystick.JOYCAPSW
        ' Only the return code is used; a result of 0 shows that DeviceHandle identifies a usable
        ' joystick, and caps is not read afterwards.
        ret = modJoystick.NativeMethods.joyGetDevCapsW(DeviceHandle, caps, Marshal.SizeOf(caps))
        If ret = 0 Then
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")
        Else
            Dim mssg As String = ""
            ' Some codes get fixed text, and any other code gets the system message through
            ' Win32Exception.
            Select Case ret
                Case 166
                    mssg = "No can do"
                Case 6, 165
                    mssg = "The joystick driver is not present, or the specified joystick identifier is invalid."
                Case 11
                    mssg = "Invalid parameter"
                Case Else
                    mssg = New Win32Exception(CInt(ret)).Message
            End Select
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Failed to open Device: {mssg}", HardwareServerLogEntry.StatusEnum.Error)
            Logger?.Error("Failed to Open: {Error} ({ret})", mssg, ret)
        End If

        Return ret = 0
    End Function
    Public Overrides Sub Close()
        Logger?.Information("Device Closed")
    End Sub
    Public Overrides Function GetEvents() As List(Of HardwareEvent)
        Dim Events As New List(Of HardwareEvent)

        '' go through each line and see if its state has changed
        For Each l In From l2 In Lines
            ' A line stays reported on every call until ResetInputLineStates makes its previous
            ' values match its current ones.
            If l.IsOn <> l.WasOn Or l.State <> l.PreviousState Then
                Events.Add(New HardwareEvent(Me, l, ServerInfo))
            End If
        Next

        Return Events
    End Function


#End Region


    Public Overrides Sub WriteOutputs()
    End Sub
    Public Overrides Sub ReadInputs()
        Dim JoyInfo As New modJoystick.JOYINFOEX
        If Me.DeviceHandle >= 0 Then
            JoyInfo.dwSize = 64
            ' &H3F adds the flags for the X, Y, Z, R, U and V positions to the button, POV and
            ' centring flags.
            JoyInfo.dwFlags = modJoystick.NativeConstants.JOY_RETURNBUTTONS Or modJoystick.NativeConstants.JOY_RETURNPOV Or modJoystick.NativeConstants.JOY_RETURNCENTERED Or &H3F ' plus the X, Y, Z, R, U and V axes

            If modJoystick.NativeMethods.joyGetPosEx(CUInt(Me.DeviceHandle), JoyInfo) = 0 Then
                Dim theState As Boolean
                Dim joybtns As New BitArray(New Integer() {CInt(JoyInfo.dwButtons)})

                '' for the first buttons, this is what we respond to and what we can set as inputs in the Program Editor
                For i = 1 To InputLineCount
                    ' The loop stops when i reaches 32, so at most 31 button bits are read.
                    If i >= 32 Then Exit For

                    With Lines(i - 1)
                        theState = joybtns.Get(i - 1)
                        ' ActiveLow inverts the raw reading before it is stored.
                        If .ActiveLow Then theState = Not theState
                        ChangeLineState(Lines(i - 1), theState, IIf(theState, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear))
                    End With
                Next

                '' The second bank of lines represent certain attributes of the joystick, but we don't respond to these
                For i = InputLineCount + 1 To InputLineCount + ExtraInputLineCount
                    With Lines(i - 1)
                        theState = False
                        Select Case i
                            Case 11 To 14 '' POV
                                '' The value of JoyInfo.dwPOV for the join position is dependant on whether the POV control provides 4 axis directions or 8 axis directions
                                '' The above case section assumes that the POV control provides only 4 axis directions, but if it can provide 8, then we must add some more cases
                                '' Probably okay as is.
                                If JoyInfo.dwPOV = Choose(i - InputLineCount, 0, 18000, 27000, 9000) Then theState = True

                            Case 15 '' Z-Rotation (R) + 
                                theState = JoyInfo.dwRpos <= 512

                            Case 16 '' Z-Rotation (R) -
                                theState = JoyInfo.dwRpos >= 65023

                            Case 17 '' U-Axis + 
                                theState = JoyInfo.dwUpos <= 512

                            Case 18 '' U-Axis -
                                theState = JoyInfo.dwUpos >= 65023

                            Case 19
                                theState = JoyInfo.dwYpos <= 512

                            Case 20
                                theState = JoyInfo.dwYpos >= 65023

                            Case 21 '' X-Axis + 
                                theState = JoyInfo.dwXpos <= 512

                            Case 22 '' X-Axis - 
                                theState = JoyInfo.dwXpos >= 65023

                            Case 23
                            Case 24
                            Case 25
                            Case 26

                        End Select

                        If .ActiveLow Then theState = Not theState
                        ChangeLineState(Lines(i - 1), theState, IIf(theState, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear))
                    End With
                Next
            End If
        End If
    End Sub

#Region "Settings"
    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.Joystick
        End Get
    End Property
    Public Overrides Function GetAdditionalParametersXml() As XElement
        Dim parentNode As New XElement("additionalParameters")

        ' The element gets an empty text node and no settings, and SetAdditionalParametersXml
        ' ignores its node and returns True.
        parentNode.Add("")
        Return parentNode
    End Function
    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        Return True
    End Function
#End Region

#Region "Hardware functions"
    Protected Friend Overrides Sub ResetInputLineStates()
        ' After this runs, GetEvents returns an empty list until ReadInputs records a new change.
        For Each l In Lines
            l.WasOn = l.IsOn
            l.PreviousState = l.State
        Next l
    End Sub
    ''' <summary>
    ''' Returns True only when the on flag or the state differs. The previous values are overwritten
    ''' only then, so they keep the values from before the last real change.
    ''' </summary>
    Public Overrides Function ChangeLineState(ByRef theLine As Line, ByVal nowIsOn As Boolean, ByVal newState As HardwareLineStateEnum) As Boolean
        Dim changed As Boolean = False

        If theLine IsNot Nothing Then
            With theLine
                If nowIsOn <> .IsOn Or newState <> .State Then
                    .WasOn = .IsOn
                    .PreviousState = .State

                    .IsOn = nowIsOn
                    .State = newState

                    changed = True
                    Logger?.Information("Line {Line} changed to {State}", .LineIndex, .State)
                End If
            End With
        End If

        Return changed
    End Function
    Public Overrides Sub TurnOffPulses()
    End Sub


#End Region

End Class
