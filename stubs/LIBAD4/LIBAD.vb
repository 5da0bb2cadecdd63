' Stand-in for bmcm's LIBAD4 driver library, which no registry serves. It simulates USB-PIO boards
' in memory: "USB-PIO:0" opens one simulated board (any other name fails with -1), and each of its
' three 8-bit ports keeps the last byte written to it, which ad_discrete_in reads back. Nothing
' drives the input pins, so input ports read 0 until something writes them; their state cannot be
' set from outside.

Namespace LIBAD4
    Public NotInheritable Class LIBAD

        Private Const BoardName As String = "usb-pio:0"
        Private Const BadHandle As Integer = -1
        Private Const ErrorNoDevice As Integer = 19
        Private Const ErrorBadHandle As Integer = 9

        Private Shared ReadOnly _lock As New Object
        Private Shared ReadOnly _ports(2) As UInteger
        Private Shared ReadOnly _directions(2) As UInteger
        Private Shared _openCount As Integer
        Private Shared _errno As Integer

        ''' <summary>
        ''' The error code of the last call that failed.
        ''' </summary>
        Public Shared Function errno() As Integer
            Return _errno
        End Function

        ''' <summary>
        ''' Opens a board by name and returns its handle, or -1 when there is no such board.
        ''' </summary>
        Public Shared Function ad_open(name As String) As Integer
            SyncLock _lock
                If String.Compare(If(name, "").Trim, BoardName, StringComparison.OrdinalIgnoreCase) <> 0 Then
                    _errno = ErrorNoDevice
                    Return BadHandle
                End If
                _openCount += 1
                Return 1
            End SyncLock
        End Function

        Public Shared Function ad_close(handle As Integer) As Integer
            SyncLock _lock
                If Not IsOpen(handle) Then Return _errno
                _openCount -= 1
                Return 0
            End SyncLock
        End Function

        ''' <summary>
        ''' Reads the byte of the port in the low byte of cha (1 to 3).
        ''' </summary>
        Public Shared Function ad_discrete_in(handle As Integer, cha As Integer, range As Integer, ByRef data As UInteger) As Integer
            SyncLock _lock
                Dim port As Integer = PortIndex(handle, cha)
                If port < 0 Then Return _errno
                data = _ports(port)
                Return 0
            End SyncLock
        End Function

        ''' <summary>
        ''' Writes a byte to the port in the low byte of cha (1 to 3).
        ''' </summary>
        Public Shared Function ad_discrete_out(handle As Integer, cha As Integer, range As Integer, data As UInteger) As Integer
            SyncLock _lock
                Dim port As Integer = PortIndex(handle, cha)
                If port < 0 Then Return _errno
                _ports(port) = data And &HFFUI
                Return 0
            End SyncLock
        End Function

        ''' <summary>
        ''' Records the direction mask (set bits are inputs) for the port in the low byte of cha, or for
        ''' every port when that byte names none.
        ''' </summary>
        Public Shared Function ad_set_line_direction(handle As Integer, cha As Integer, mask As UInteger) As Integer
            SyncLock _lock
                If Not IsOpen(handle) Then Return _errno
                Dim port As Integer = (cha And &HFF) - 1
                For i As Integer = 0 To 2
                    If port < 0 OrElse port > 2 OrElse port = i Then _directions(i) = mask
                Next
                Return 0
            End SyncLock
        End Function

        Private Shared Function IsOpen(handle As Integer) As Boolean
            If handle = 1 AndAlso _openCount > 0 Then Return True
            _errno = ErrorBadHandle
            Return False
        End Function

        Private Shared Function PortIndex(handle As Integer, cha As Integer) As Integer
            If Not IsOpen(handle) Then Return -1
            Dim port As Integer = (cha And &HFF) - 1
            If port < 0 OrElse port > 2 Then
                _errno = ErrorNoDevice
                Return -1
            End If
            Return port
        End Function
    End Class
End Namespace
