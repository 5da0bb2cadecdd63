Imports GaldeLio.HardwareServiceCore5

''' <summary>
''' The monitor's main window. It owns the connection to the hardware service on this machine and
''' opens the service log and the About box.
''' </summary>
Public Class frmMain

    Private Const WindowPositionKey As String = GaldeLio.Common5.HardwareShared.SharedHkcuRegistryKey & "\Service Monitor"

    Private _connection As Connection

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ReadWindowPosition(Me, WindowPositionKey)
        ConnectToService()
    End Sub

    ''' <summary>
    ''' Keeps a connection that still answers a ping, and otherwise connects again; the status line
    ''' says whether the service is there.
    ''' </summary>
    Private Function ConnectToService() As Boolean
        If _connection IsNot Nothing AndAlso _connection.Ping() Then Return True
        _connection?.Disconnect()
        _connection = New Connection($"{My.Computer.Name} - Service Monitor")
        _connection.Server.Address = My.Computer.Name
        _connection.Server.Port = Hardware.DefaultPort
        Dim connected As Boolean = _connection.Connect() = HardwareReturnCodeEnum.OK
        lblStatus.Text = If(connected,
            $"Connected to the {Hardware.HardwareServiceName} on {My.Computer.Name}.",
            $"The {Hardware.HardwareServiceName} is not running on {My.Computer.Name}.")
        Return connected
    End Function

    Private Sub cmdServiceLog_Click(sender As Object, e As EventArgs) Handles cmdServiceLog.Click
        If Not ConnectToService() Then Return
        Using log As New frmConnections With {.HardwareConnection = _connection}
            log.ShowDialog(Me)
        End Using
    End Sub

    Private Sub cmdAbout_Click(sender As Object, e As EventArgs) Handles cmdAbout.Click
        Using about As New frmAbout
            about.ShowDialog(Me)
        End Using
    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        WriteWindowPosition(Me, WindowPositionKey)
        _connection?.Disconnect()
    End Sub
End Class
