' Stand-in for PI Engineering's PIEHidDotNet library, which no registry serves. It simulates one
' X-keys HD15 GPIO unit (product id 1351) in memory: output reports are accepted and the outputs
' they switch are kept, and a "get data now" report (command &HB1) answers through the data
' callback with an input report. Nothing drives the inputs, so every input reads released; their
' state cannot be set from outside.

Public Enum DataCallbackFilterType
    callOnChangedData = 0
    callOnChangedDataWithoutTimestamp = 1
    callAlways = 2
End Enum

Public Interface PIEDataHandler
    Sub HandlePIEHidData(data() As Byte, sourceDevice As PIEDevice)
End Interface

Public Interface PIEErrorHandler
    Sub HandlePIEHidError([error] As Integer, sourceDevice As PIEDevice)
End Interface

Public Class PIEDevice
    Private Const ReportLength As Integer = 36
    Private Const CommandGetDataNow As Byte = &HB1
    Private Const ErrorNotOpen As Integer = 302

    Private Shared ReadOnly _devices As PIEDevice() = {New PIEDevice(1351)}

    Private ReadOnly _lock As New Object
    Private ReadOnly _outputs As New Dictionary(Of Integer, Byte)
    Private _open As Boolean
    Private _dataHandler As PIEDataHandler
    Private _errorHandler As PIEErrorHandler

    Private Sub New(pid As Integer)
        Me.Pid = pid
    End Sub

    Public ReadOnly Property Pid As Integer
    Public ReadOnly Property HidUsagePage As Integer = &HC
    Public ReadOnly Property ReadLength As Integer = ReportLength
    Public ReadOnly Property WriteLength As Integer = ReportLength

    ''' <summary>
    ''' Every X-keys unit attached to this machine.
    ''' </summary>
    Public Shared Function EnumeratePIE() As PIEDevice()
        Return _devices
    End Function

    Public Function SetupInterface(useCallbacks As Boolean) As Integer
        _open = True
        Return 0
    End Function

    Public Sub CloseInterface()
        SyncLock _lock
            _open = False
            _dataHandler = Nothing
            _errorHandler = Nothing
        End SyncLock
    End Sub

    Public Sub SetDataCallback(handler As PIEDataHandler, filter As DataCallbackFilterType)
        _dataHandler = handler
    End Sub

    Public Sub SetErrorCallback(handler As PIEErrorHandler)
        _errorHandler = handler
    End Sub

    ''' <summary>
    ''' Sends one output report: byte 1 is the command, the bytes after it its arguments. Returns 0
    ''' when the report was taken.
    ''' </summary>
    Public Function WriteData(data As Byte()) As Integer
        Dim handler As PIEDataHandler
        SyncLock _lock
            If Not _open Then
                _errorHandler?.HandlePIEHidError(ErrorNotOpen, Me)
                Return ErrorNotOpen
            End If
            If data(1) <> CommandGetDataNow Then
                _outputs((CInt(data(1)) << 8) Or data(2)) = data(3)
                Return 0
            End If
            handler = _dataHandler
        End SyncLock
        Dim report(ReportLength - 1) As Byte
        handler?.HandlePIEHidData(report, Me)
        Return 0
    End Function
End Class
