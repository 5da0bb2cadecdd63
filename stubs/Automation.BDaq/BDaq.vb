' Stand-in for Advantech's DAQNavi library (Automation.BDaq), which no registry serves. It simulates
' one board, device number 0, with one 8-bit digital input port and one 8-bit digital output port.
' The board is a loopback: the input port reads the byte last written to the output port, so input
' state is set by writing the outputs. Nothing else is simulated.

Namespace Automation.BDaq

    Public Enum ErrorCode
        Success = 0
        ErrorDeviceNotExist = 1
        ErrorFuncNotInited = 2
        ErrorParamOutOfRange = 3
        ErrorUndefined = 4
    End Enum

    Public Enum AccessMode
        ModeRead = 0
        ModeWrite = 1
        ModeWriteWithReset = 2
    End Enum

    ''' <summary>
    ''' Selects a board by its device number.
    ''' </summary>
    Public Class DeviceInformation
        Public Property DeviceNumber As Integer = -1
        Public Property DeviceMode As AccessMode
        Public Property ModuleIndex As Integer
        Public Property Description As String = ""
    End Class

    ''' <summary>
    ''' The simulated boards and their port state.
    ''' </summary>
    Friend NotInheritable Class SimulatedBoards
        Friend Const PortsPerBoard As Integer = 1
        Friend Shared ReadOnly Descriptions As String() = {"Simulated DAQ board,BID#0"}
        Friend Shared ReadOnly Outputs(PortsPerBoard - 1) As Byte
        Friend Shared ReadOnly Lock As New Object

        Friend Shared Function Exists(deviceNumber As Integer) As Boolean
            Return deviceNumber >= 0 AndAlso deviceNumber < Descriptions.Length
        End Function
    End Class

    Public NotInheritable Class BDaqEnumerator
        Public Class EnumDeviceArgs
            Public Property DeviceNumber As Integer
            Public Property Description As String
        End Class

        Public Delegate Function EnumDeviceDelegate(args As EnumDeviceArgs) As Boolean

        ''' <summary>
        ''' Calls the delegate once per board until it returns False.
        ''' </summary>
        Public Shared Sub EnumerateDevices(callback As EnumDeviceDelegate)
            For i As Integer = 0 To SimulatedBoards.Descriptions.Length - 1
                If Not callback(New EnumDeviceArgs With {.DeviceNumber = i, .Description = SimulatedBoards.Descriptions(i)}) Then Exit For
            Next
        End Sub
    End Class

    ''' <summary>
    ''' What the digital input and output controls share: selecting a board and its details.
    ''' </summary>
    Public MustInherit Class InstantDioCtrlBase
        Implements IDisposable

        Private _selected As DeviceInformation

        Public ReadOnly Property Initialized As Boolean
            Get
                Return _selected IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Throws when no board has the given device number.
        ''' </summary>
        Public Property SelectedDevice As DeviceInformation
            Get
                Return _selected
            End Get
            Set(value As DeviceInformation)
                If value Is Nothing OrElse Not SimulatedBoards.Exists(value.DeviceNumber) Then
                    Throw New ArgumentException("The device does not exist.")
                End If
                value.Description = SimulatedBoards.Descriptions(value.DeviceNumber)
                _selected = value
            End Set
        End Property

        Public ReadOnly Property PortCount As Integer
            Get
                Return If(Initialized, SimulatedBoards.PortsPerBoard, 0)
            End Get
        End Property

        Public ReadOnly Property BoardId As Integer
            Get
                Return If(Initialized, _selected.DeviceNumber, -1)
            End Get
        End Property

        Public ReadOnly Property BoardVersion As String
            Get
                Return "Simulated"
            End Get
        End Property

        Public ReadOnly Property DllVersion As String
            Get
                Return GetType(InstantDioCtrlBase).Assembly.GetName.Version.ToString
            End Get
        End Property

        Public ReadOnly Property DriverVersion As String
            Get
                Return "Simulated"
            End Get
        End Property

        Public ReadOnly Property Location As String
            Get
                Return If(Initialized, _selected.Description, "")
            End Get
        End Property

        Protected Function CheckPort(port As Integer) As ErrorCode
            If Not Initialized Then Return ErrorCode.ErrorFuncNotInited
            If port < 0 OrElse port >= PortCount Then Return ErrorCode.ErrorParamOutOfRange
            Return ErrorCode.Success
        End Function

        Public Sub Cleanup()
            _selected = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Cleanup()
        End Sub
    End Class

    Public Class InstantDiCtrl
        Inherits InstantDioCtrlBase

        ''' <summary>
        ''' Reads one input port, which follows the board's output port.
        ''' </summary>
        Public Function Read(port As Integer, ByRef data As Byte) As ErrorCode
            Dim result As ErrorCode = CheckPort(port)
            If result = ErrorCode.Success Then
                SyncLock SimulatedBoards.Lock
                    data = SimulatedBoards.Outputs(port)
                End SyncLock
            End If
            Return result
        End Function
    End Class

    Public Class InstantDoCtrl
        Inherits InstantDioCtrlBase

        Public Function Write(port As Integer, data As Byte) As ErrorCode
            Dim result As ErrorCode = CheckPort(port)
            If result = ErrorCode.Success Then
                SyncLock SimulatedBoards.Lock
                    SimulatedBoards.Outputs(port) = data
                End SyncLock
            End If
            Return result
        End Function
    End Class

End Namespace
