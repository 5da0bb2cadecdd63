' Lists the joysticks on the machine through the Windows multimedia API in winmm.dll and returns
' each one's id with its product name. GetJoysticks asks joyGetNumDevs how many joystick ids the
' driver supports. It probes each id with joyGetPos so unplugged ids are skipped, then reads the
' name with joyGetDevCapsW into a JOYCAPSW structure. NativeMethods holds the P/Invoke
' declarations, NativeConstants the flag and error codes compared against their results, and the
' structures mirror the native layouts those calls fill in.
Imports System.Runtime.InteropServices

Module modJoystick


    ''' <summary>
    ''' Returns a list of (joystick id, product name) pairs. It is empty when nothing is found, and
    ''' if an exception occurs part way, the pairs added before it are still returned.
    ''' </summary>
    Function GetJoysticks() As List(Of Tuple(Of Integer, String))

        ___BRDebug.EnterMethod()
        ' Lazy builds the list on the first read of Value, and the return path reads Value
        ' unconditionally, so the caller gets an empty list rather than Nothing when no joystick
        ' is added.
        Dim joysticks = New Lazy(Of List(Of Tuple(Of Integer, String)))()

        Try

            Dim numdevs As Integer
            Dim ji As JOYINFO
            ' joyGetNumDevs reports how many ids the driver supports, not how many devices are
            ' connected, so each id still has to be probed below. The UInteger result is narrowed
            ' into an Integer here.
            numdevs = NativeMethods.joyGetNumDevs
            ___BRDebug.Append("Found " & numdevs & " joysticks", DebugMode.Normal, DebugIndent.None)
            Dim jc As JOYCAPSW

            ' The loop bound is inclusive: with numdevs = 16 it probes ids 0 through 16, which is
            ' 17 calls. The Integer jid is converted to the UInteger parameter of joyGetPos.
            For jid As Integer = 0 To numdevs
                ___BRDebug.Append("Getting joy pos for joystick " & jid, DebugMode.Normal, DebugIndent.None)
                ' Only JOYERR_UNPLUGGED causes a skip. Any other return code, including other
                ' errors, still goes on to the capabilities query, which applies its own check.
                If NativeMethods.joyGetPos(jid, ji) = NativeConstants.JOYERR_UNPLUGGED Then
                    ' skip because unplugged
                Else

                    ' Clears fields left from the previous id before the structure is passed by
                    ' reference again.
                    jc = Nothing
                    ___BRDebug.Append("Getting joy caps for joystick " & jid, DebugMode.Normal, DebugIndent.None)
                    ' The id is added only when the capabilities call returns JOYERR_NOERROR.
                    ' Marshal.SizeOf gives the unmanaged size of the Unicode JOYCAPSW layout,
                    ' passed as the buffer length.
                    If NativeMethods.joyGetDevCapsW(jid, jc, System.Runtime.InteropServices.Marshal.SizeOf(jc)) = NativeConstants.JOYERR_NOERROR Then
                        ___BRDebug.Append("Joystick name is " & jc.szPname, DebugMode.Normal, DebugIndent.None)
                        joysticks.Value.Add(New Tuple(Of Integer, String)(jid, jc.szPname))
                    End If
                End If
            Next

        Catch ex As Exception
            ' The exception is logged and swallowed, and control falls through to return whatever
            ' was collected.
            ___BRDebug.Append("Error getting joysticks: " & ex.Message, DebugMode.Normal, DebugIndent.None)
        End Try

        Dim retValue = joysticks.Value
        ___BRDebug.ExitMethod()
        Return retValue

    End Function

    ''' <summary>
    ''' Values that the winmm joystick calls accept as flags or return as results; GetJoysticks
    ''' compares against JOYERR_UNPLUGGED and JOYERR_NOERROR.
    ''' </summary>
    Public NotInheritable Class NativeConstants

        ' The joyGetPosEx dwFlags values.
        Public Const JOY_RETURNBUTTONS As Integer = &H80
        Public Const JOY_RETURNPOV As Integer = &H40
        Public Const JOY_RETURNCENTERED As Integer = &H400


        ' CONSTANTS - Hat switch values converted to degrees
        Public Const JOY_POVLEFT As Integer = 27000
        Public Const JOY_POVRIGHT As Integer = 9000
        Public Const JOY_POVFORWARD As Integer = 0
        Public Const JOY_POVBACKWARD As Integer = 18000
        ''' <summary>
        ''' Unlike the other hat switch values, this one is a String, so it cannot be compared
        ''' directly with an integer POV reading.
        ''' </summary>
        Public Const JOY_POVCENTERED As String = "-1"

        ' Joystick capabilities (dwCaps).
        Public Const JOYCAPS_HASZ As Integer = &H1
        Public Const JOYCAPS_HASR As Integer = &H2
        Public Const JOYCAPS_HASU As Integer = &H4
        Public Const JOYCAPS_HASV As Integer = &H8
        Public Const JOYCAPS_HASPOV As Integer = &H10
        Public Const JOYCAPS_POV4DIR As Integer = &H20
        Public Const JOYCAPS_POVCTS As Integer = &H40

        ''' <summary>
        ''' The joystick error codes are offsets from this base; for example, JOYERR_UNPLUGGED is
        ''' 160 + 7 = 167.
        ''' </summary>
        Public Const JOYERR_BASE As Integer = 160
        Public Const JOYERR_PARMS As Integer = JOYERR_BASE + 5
        Public Const JOYERR_NOCANDO As Integer = JOYERR_BASE + 6
        Public Const JOYERR_UNPLUGGED As Integer = JOYERR_BASE + 7

        Public Const JOYERR_NOERROR As Integer = &H0

        Public Const MMSYSERR_NODRIVER As Int32 = 6
        Public Const MMSYSERR_INVALPARAM As Int32 = 11

    End Class

    Public Class NativeMethods
        Sub New()
        End Sub

        ''' <summary>
        ''' These functions have empty bodies because DllImport binds each one to the named
        ''' winmm.dll export at run time. GetJoysticks calls joyGetPos, joyGetNumDevs and
        ''' joyGetDevCapsW.
        ''' </summary>
        <System.Runtime.InteropServices.DllImportAttribute("winmm.dll", EntryPoint:="joyGetPos")>
        Public Shared Function joyGetPos(ByVal uJoyID As UInteger, ByRef pji As JOYINFO) As UInteger
        End Function

        <System.Runtime.InteropServices.DllImportAttribute("winmm.dll", EntryPoint:="joyGetPosEx")>
        Public Shared Function joyGetPosEx(ByVal uJoyID As UInteger, ByRef pji As JOYINFOEX) As UInteger
        End Function


        <System.Runtime.InteropServices.DllImportAttribute("winmm.dll", EntryPoint:="joyGetNumDevs")>
        Public Shared Function joyGetNumDevs() As UInteger
        End Function


        <System.Runtime.InteropServices.DllImportAttribute("winmm.dll", EntryPoint:="joySetCapture")>
        Public Shared Function joySetCapture(ByVal hwnd As IntPtr, ByVal uJoyID As UInteger, ByVal uPeriod As UInteger, <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Bool)> ByVal fChanged As Boolean) As UInteger
        End Function

        ''' <summary>
        ''' The A and W variants pair with JOYCAPSA and JOYCAPSW, whose CharSet (Ansi or Unicode)
        ''' matches the export so the string fields marshal with the right character width.
        ''' </summary>
        <System.Runtime.InteropServices.DllImportAttribute("winmm.dll", EntryPoint:="joyGetDevCapsA")>
        Public Shared Function joyGetDevCapsA(<System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.I4)> ByVal uJoyID As UInteger, ByRef pjc As JOYCAPSA, ByVal cbjc As UInteger) As UInteger
        End Function

        <System.Runtime.InteropServices.DllImportAttribute("winmm.dll", EntryPoint:="joyGetDevCapsW")>
        Public Shared Function joyGetDevCapsW(<System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.I4)> ByVal uJoyID As Integer, ByRef pjc As JOYCAPSW, ByVal cbjc As UInteger) As UInteger
        End Function

        <System.Runtime.InteropServices.DllImportAttribute("winmm.dll", EntryPoint:="joyGetThreshold")>
        Public Shared Function joyGetThreshold(ByVal uJoyID As UInteger, ByRef puThreshold As UInteger) As UInteger
        End Function

        <System.Runtime.InteropServices.DllImportAttribute("winmm.dll", EntryPoint:="joySetThreshold")>
        Public Shared Function joySetThreshold(ByVal uJoyID As UInteger, ByVal uThreshold As UInteger) As UInteger
        End Function

        <System.Runtime.InteropServices.DllImportAttribute("winmm.dll", EntryPoint:="joyReleaseCapture")>
        Public Shared Function joyReleaseCapture(ByVal uJoyID As UInteger) As UInteger
        End Function

    End Class

    ''' <summary>
    ''' With sequential layout, field order and types must match the native structure exactly.
    ''' Reordering or retyping a field shifts every later offset and corrupts the data the call
    ''' writes back. The string buffers are fixed at 32, 32 and 260 characters.
    ''' </summary>
    <Runtime.InteropServices.StructLayoutAttribute(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Structure JOYCAPSA
        Public wMid As UInt16
        Public wPid As UInt16
        <Runtime.InteropServices.MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst:=32)> Public szPname As String
        Public wXmin As UInt32
        Public wXmax As UInt32
        Public wYmin As UInt32
        Public wYmax As UInt32
        Public wZmin As UInt32
        Public wZmax As UInt32
        Public wNumButtons As UInt32
        Public wPeriodMin As UInt32
        Public wPeriodMax As UInt32
        Public wRmin As UInt32
        Public wRmax As UInt32
        Public wUmin As UInt32
        Public wUmax As UInt32
        Public wVmin As UInt32
        Public wVmax As UInt32
        Public wCaps As UInt32
        Public wMaxAxes As UInt32
        Public wNumAxes As UInt32
        Public wMaxButtons As UInt32
        <Runtime.InteropServices.MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst:=32)> Public szRegKey As String
        <Runtime.InteropServices.MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst:=260)> Public szOEMVxD As String
    End Structure

    ''' <summary>
    ''' This is the same layout as JOYCAPSA, but strings are marshalled as Unicode to match
    ''' joyGetDevCapsW, which GetJoysticks uses.
    ''' </summary>
    <Runtime.InteropServices.StructLayoutAttribute(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Structure JOYCAPSW
        Public wMid As UInt16
        Public wPid As UInt16
        <Runtime.InteropServices.MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst:=32)> Public szPname As String
        Public wXmin As UInt32
        Public wXmax As UInt32
        Public wYmin As UInt32
        Public wYmax As UInt32
        Public wZmin As UInt32
        Public wZmax As UInt32
        Public wNumButtons As UInt32
        Public wPeriodMin As UInt32
        Public wPeriodMax As UInt32
        Public wRmin As UInt32
        Public wRmax As UInt32
        Public wUmin As UInt32
        Public wUmax As UInt32
        Public wVmin As UInt32
        Public wVmax As UInt32
        Public wCaps As UInt32
        Public wMaxAxes As UInt32
        Public wNumAxes As UInt32
        Public wMaxButtons As UInt32
        <Runtime.InteropServices.MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst:=32)> Public szRegKey As String
        <Runtime.InteropServices.MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst:=260)> Public szOEMVxD As String
    End Structure


    ''' <summary>
    ''' Receives the axis positions and button state from joyGetPos. GetJoysticks uses that call
    ''' only for its return code and ignores these values.
    ''' </summary>
    Public Structure JOYINFO
        Public wXpos As UInt32
        Public wYpos As UInt32
        Public wZpos As UInt32
        Public wButtons As UInt32

    End Structure

    ''' <summary>
    ''' Filled by joyGetPosEx. dwFlags takes the JOY_RETURN values from NativeConstants to choose
    ''' which fields are returned.
    ''' </summary>
    Public Structure JOYINFOEX
        Public dwSize As UInt32
        Public dwFlags As UInt32
        Public dwXpos As UInt32
        Public dwYpos As UInt32
        Public dwZpos As UInt32
        Public dwRpos As UInt32
        Public dwUpos As UInt32
        Public dwVpos As UInt32
        Public dwButtons As UInt32
        Public dwButtonNumber As UInt32
        Public dwPOV As UInt32
        Public dwReserved1 As UInt32
        Public dwReserved2 As UInt32
    End Structure

End Module
