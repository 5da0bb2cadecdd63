Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.HardwareServiceCore5

''' <summary>
''' The far ends that tests talk to the service's devices with.
''' </summary>
Friend Module Peers
    ''' <summary>
    ''' Opens a TCP connection to a port on this machine and sends the text.
    ''' </summary>
    Public Sub SendTcp(port As Integer, text As String)
        Using client As New TcpClient("127.0.0.1", port)
            Dim data As Byte() = Encoding.UTF8.GetBytes(text)
            client.GetStream.Write(data, 0, data.Length)
            ' The connection stays open for 200 ms after the write before Using closes it, so each
            ' call returns at least that long after sending.
            Threading.Thread.Sleep(200)
        End Using
    End Sub

    ''' <summary>
    ''' Sends one datagram from an ephemeral local port; no reply is read.
    ''' </summary>
    Public Sub SendUdp(port As Integer, text As String)
        Using client As New UdpClient()
            Dim data As Byte() = Encoding.UTF8.GetBytes(text)
            client.Send(data, data.Length, "127.0.0.1", port)
        End Using
    End Sub

    ''' <summary>
    ''' Everything received in datagrams on a port of this machine, while it is open.
    ''' </summary>
    Public NotInheritable Class UdpPeer
        Implements IDisposable
        ''' <summary>
        ''' Each datagram becomes one entry, decoded as ASCII, in arrival order.
        ''' </summary>
        Public ReadOnly Received As New ConcurrentQueue(Of String)
        Private ReadOnly _client As UdpClient

        ''' <summary>
        ''' Holds the port alone (Mono's UdpClient would otherwise share it).
        ''' </summary>
        Public Sub New(port As Integer, Optional reply As Func(Of String, String) = Nothing)
            _client = New UdpClient(AddressFamily.InterNetwork)
            _client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
            _client.Client.Bind(New IPEndPoint(IPAddress.Loopback, port))
            Dim worker As New Threading.Thread(
                Sub()
                    ' The loop ends only through an exception, such as the one Receive throws once
                    ' Dispose closes the socket; it is swallowed and the thread ends.
                    Try
                        While True
                            Dim from As IPEndPoint = Nothing
                            ' Receive fills from with the sender's endpoint, and any reply goes
                            ' back to that endpoint.
                            Dim text As String = Encoding.ASCII.GetString(_client.Receive(from))
                            Received.Enqueue(text)
                            ' With no reply function, or one that returns Nothing, nothing is sent
                            ' back.
                            Dim answer As String = reply?.Invoke(text)
                            ' answer.Length serves as the byte count because ASCII encodes each
                            ' character as one byte.
                            If answer IsNot Nothing Then _client.Send(Encoding.ASCII.GetBytes(answer), answer.Length, from)
                        End While
                    Catch ex As Exception
                    End Try
                End Sub) With {.IsBackground = True}
            ' A background thread, so a peer that is never disposed does not keep the process
            ' alive.
            worker.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _client.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Everything received by a TCP listener on a port of this machine, all connections together.
    ''' </summary>
    Public NotInheritable Class TcpPeer
        Implements IDisposable
        ''' <summary>
        ''' Text from every connection, appended under a lock on the builder itself, because each
        ''' connection has its own reader thread.
        ''' </summary>
        Private ReadOnly _text As New StringBuilder
        Private ReadOnly _listener As TcpListener

        Public Sub New(port As Integer)
            _listener = New TcpListener(IPAddress.Loopback, port)
            _listener.Start()
            Dim worker As New Threading.Thread(
                Sub()
                    Try
                        While True
                            ' Each accepted connection gets its own reader thread, so several are
                            ' read at once and their chunks interleave in arrival order.
                            Dim client As TcpClient = _listener.AcceptTcpClient()
                            Dim reader As New Threading.Thread(
                                Sub()
                                    Dim buffer(1023) As Byte
                                    Try
                                        ' Read returns 0 when the far end closes, which ends the
                                        ' loop; a reset throws and is swallowed.
                                        Dim count As Integer = client.GetStream.Read(buffer, 0, buffer.Length)
                                        While count > 0
                                            SyncLock _text
                                                _text.Append(Encoding.UTF8.GetString(buffer, 0, count))
                                            End SyncLock
                                            count = client.GetStream.Read(buffer, 0, buffer.Length)
                                        End While
                                    Catch ex As Exception
                                    End Try
                                End Sub) With {.IsBackground = True}
                            reader.Start()
                        End While
                    Catch ex As Exception
                    End Try
                End Sub) With {.IsBackground = True}
            worker.Start()
        End Sub

        ''' <summary>
        ''' A snapshot of everything received so far, taken under the same lock as the appends.
        ''' </summary>
        Public ReadOnly Property Text As String
            Get
                SyncLock _text
                    Return _text.ToString
                End SyncLock
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the listener makes AcceptTcpClient throw, which ends the accept thread;
            ' readers of connections already open run on until those connections close.
            _listener.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' Forwards connections made to a loopback port on to the service from the loopback address,
    ''' so that the service sees a caller on the loopback address, which is local.
    ''' </summary>
    Public NotInheritable Class LoopbackRelay
        Implements IDisposable
        ''' <summary>
        ''' Port 0 lets the system pick a free port, and ServiceUri reads the chosen one back.
        ''' </summary>
        Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)

        Public Sub New()
            _listener.Start()
            ' The service is reached at the first address DNS gives for this computer's name, not
            ' at loopback.
            Dim target As IPAddress = Dns.GetHostEntry(My.Computer.Name).AddressList(0)
            Dim worker As New Threading.Thread(
                Sub()
                    Try
                        While True
                            Dim inbound As TcpClient = _listener.AcceptTcpClient()
                            Dim outbound As New TcpClient(New IPEndPoint(IPAddress.Loopback, 0))
                            outbound.Connect(target, Hardware.DefaultPort)
                            ' Two copy threads per connection, one for each direction; each ends
                            ' when its source closes or fails.
                            Pump(inbound.GetStream, outbound.GetStream)
                            Pump(outbound.GetStream, inbound.GetStream)
                        End While
                    Catch ex As Exception
                    End Try
                End Sub) With {.IsBackground = True}
            worker.Start()
        End Sub

        ''' <summary>
        ''' The service's address through this relay.
        ''' </summary>
        Public ReadOnly Property ServiceUri As Uri
            Get
                ' Built from the port the system assigned to the listener.
                Return New Uri($"net.tcp://127.0.0.1:{CType(_listener.LocalEndpoint, IPEndPoint).Port}/GaldeLio.HardwareService5")
            End Get
        End Property

        Private Shared Sub Pump(source As IO.Stream, destination As IO.Stream)
            Dim worker As New Threading.Thread(Sub()
                                                   Try
                                                       source.CopyTo(destination)
                                                   Catch ex As Exception
                                                   End Try
                                               End Sub) With {.IsBackground = True}
            worker.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' Collects the events a connection receives.
    ''' </summary>
    Public NotInheritable Class EventLog
        ''' <summary>
        ''' Never cleared, so Has reports any event received since construction.
        ''' </summary>
        Public ReadOnly Events As New ConcurrentQueue(Of HardwareEvent)

        Public Sub New(client As Connection)
            ' Events raised before this handler is attached are not recorded, so a log must be
            ' created before the events it should see.
            AddHandler client.OnHardwareEvents, Sub(sender, e)
                                                    For Each ev In e.Events
                                                        Events.Enqueue(ev)
                                                    Next
                                                End Sub
        End Sub

        ''' <summary>
        ''' True once any recorded event matches the device, line and on state; order and count are
        ''' not checked.
        ''' </summary>
        Public Function Has(device As Integer, line As Integer, isOn As Boolean) As Boolean
            Return Events.Any(Function(ev) ev.ServiceDeviceIndex = device AndAlso ev.DeviceLineIndex = line AndAlso ev.IsOn = isOn)
        End Function
    End Class
End Module
