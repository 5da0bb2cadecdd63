Imports System.ServiceModel
Imports System.ServiceModel.Channels

''' <summary>
''' The callback options let the service call back into this object while one of its own requests is
''' still running (Reentrant). Because UseSynchronizationContext is False, the callbacks, and so
''' every event they raise, run on WCF threads rather than the UI thread, so handlers that touch UI
''' must marshal themselves. The callback side has no limit on the number of serialized objects.
''' </summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Reentrant, AutomaticSessionShutdown:=True, UseSynchronizationContext:=False, MaxItemsInObjectGraph:=Integer.MaxValue)> _
Public NotInheritable Class Connection
    Implements IHardwareCallback
    Implements IDisposable

#Region " Events "

    ''' <summary>
    ''' Raised from the HardwareEvents callback; the client key and event list from the service are
    ''' passed on unchanged.
    ''' </summary>
    Public Event OnHardwareEvents(ByVal sender As Object, ByVal e As HardwareEventArgs)
    ''' <summary>
    ''' Raised when the service calls ServiceTerminating; the args carry this object's own ClientKey
    ''' and Server, since the callback itself carries no data.
    ''' </summary>
    Public Event OnServiceTerminating(ByVal sender As Object, ByVal e As HardwareServerEventArgs)


    ''' <summary>
    ''' Connected is raised only by Connect after Register returns OK. Disconnected is raised by
    ''' Disconnect and also by the channel's Closed event, so one disconnect can reach handlers more
    ''' than once.
    ''' </summary>
    Public Event Connected(ByVal sender As Object, ByVal e As EventArgs)
    Public Event Disconnected(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Forwarded from the channel's Faulted event; a faulted channel cannot be reused, so the
    ''' caller has to call Connect again.
    ''' </summary>
    Public Event Faulted(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' These two are raised only during Connect's automatic subscription, based on the code
    ''' Subscribe returns; the public Subscribe method only returns the code.
    ''' </summary>
    Public Event LineUnavailable(sender As Object, e As HardwareServerEventArgs)
    Public Event DeviceUnavailable(sender As Object, e As HardwareServerEventArgs)

    ''' <summary>
    ''' Raised from the HardwareConfigurationChanged callback, wrapping the configuration the
    ''' service sent.
    ''' </summary>
    Public Event ConfigurationChanged(ByVal sender As Object, ByVal e As HardwareConfigEventArgs)
#End Region

#Region " Publicly accessible properties "
    ''' <summary>
    ''' Connect reads Address and Port from this to build the endpoint; the constructor sets it to a
    ''' new ServerInfo.
    ''' </summary>
    Public Property Server As ServerInfo
    ''' <summary>
    ''' When True, Connect subscribes every entry in LineConnections right after a successful
    ''' Register.
    ''' </summary>
    Public Property AutoSubscribeToLines As Boolean = True
    Public Property ConnectionReference As String = ""

    ''' <summary>
    ''' Declared WithEvents so that adds and removes are passed on to the server while the channel
    ''' is Opened (see _LineSubscriptions_CollectionChanged).
    ''' </summary>
    Private WithEvents _LineSubscriptions As ObjectModel.ObservableCollection(Of ClientLineSubscription)
#End Region

#Region " Private data "
    ''' <summary>
    ''' Holds the same object as mServerChannel, typed as ICommunicationObject so its Closed and
    ''' Faulted events can be handled. Reassigning it moves the handlers to the new channel.
    ''' </summary>
    Private WithEvents mCommObject As System.ServiceModel.ICommunicationObject
    ''' <summary>
    ''' Proxy created by Connect. Disconnect clears only the factory and leaves this assigned, so
    ''' ConnectionState still reads the old channel's state afterwards.
    ''' </summary>
    Private mServerChannel As IHardwareServer
    Private mChannelFactory As DuplexChannelFactory(Of IHardwareServer)
    ''' <summary>
    ''' Starts as Hardware.InvalidClientHandle. It is passed to Register and then to every
    ''' per-client server call.
    ''' </summary>
    Private mClientHandle As UInteger = Hardware.InvalidClientHandle
    ''' <summary>
    ''' Holds the message of the most recently caught exception. Only some wrappers set it, and Ping
    ''' clears it after any call that completes.
    ''' </summary>
    Private mLastError As String = ""
    Public Property ClientKey As String = ""
    ''' <summary>
    ''' Set by Connect and Disconnect to Connected, Disconnected or Invalid. ConnectionState reports
    ''' the live channel state instead of this value.
    ''' </summary>
    Private mState As HardwareClientConnectionStateEnum
#End Region

#Region " Connection methods "
    ''' <summary>
    ''' The reference is sent to the server in Register. The subscription list starts empty.
    ''' </summary>
    Public Sub New(YourConnectionReference As String)
        Me.Server = New ServerInfo
        ConnectionReference = YourConnectionReference
        _LineSubscriptions = New ObjectModel.ObservableCollection(Of ClientLineSubscription)
    End Sub

    Protected Friend Sub HardwareEvents(ClientKey As String, Events As List(Of HardwareEvent)) Implements IHardwareCallback.HardwareEvents
        RaiseEvent OnHardwareEvents(Me, New HardwareEventArgs(ClientKey, Events))
    End Sub


    Protected Friend Sub ServiceTerminating() Implements IHardwareCallback.ServiceTerminating
        RaiseEvent OnServiceTerminating(Me, New HardwareServerEventArgs(ClientKey, Me.Server))
    End Sub

    ''' <summary>
    ''' Connect builds a NetTcp endpoint from Server and creates a duplex channel with this object
    ''' as the callback. It registers with the server and, on OK, subscribes the stored lines. The
    ''' result is InvalidParameter for a bad address, CommunicationError for any exception, OK, or
    ''' whatever non-OK code Register returns.
    ''' </summary>
    Public Function Connect() As HardwareReturnCodeEnum
        ___BRDebug.EnterMethod()

        ' An address that is only whitespace counts as missing.
        If Me.Server Is Nothing OrElse String.IsNullOrEmpty(Server.Address.Trim) Then
            Dim Temp As String = "No Server"
            ___BRDebug.ExitMethod(Temp)
            Return HardwareReturnCodeEnum.InvalidParameter
        End If

        ' The True argument enables reliable sessions; no security is applied to the TCP
        ' transport.
        Dim ServerBinding As New NetTcpBinding(SecurityMode.None, True)

        Dim ServerURI As Uri
        Dim ServerAddress As EndpointAddress
        Try
            ServerURI = New Uri("net.tcp://" & Server.Address & ":" & Server.Port & "/GaldeLio.HardwareService5")
            ServerAddress = New EndpointAddress(ServerURI)
        Catch ex As Exception
            mLastError = ex.Message
            Dim Temp As String = "Error : " & ex.Message
            ___BRDebug.ExitMethod(Temp)
            Return HardwareReturnCodeEnum.InvalidParameter
        End Try

        Try
            Dim Temp As String = "Creating Channel"
            ___BRDebug.Append(Temp)
            ' The reliable-session settings use an InactivityTimeout of MaxValue so an idle
            ' session is never dropped for inactivity.
            Dim BindEl As New ReliableSessionBindingElement() With {.MaxPendingChannels = 16384}
            Dim R As New OptionalReliableSession(BindEl) With {.Enabled = True, .InactivityTimeout = TimeSpan.MaxValue}
            Hardware.SetReliableSession(ServerBinding, R)
            ' Open, send and close each get 10 seconds. ReceiveTimeout is MaxValue so the duplex
            ' channel can wait for callbacks indefinitely. Any single reply or callback larger
            ' than 512000 bytes is rejected.
            ServerBinding.CloseTimeout = TimeSpan.FromSeconds(10)
            ServerBinding.OpenTimeout = TimeSpan.FromSeconds(10)
            ServerBinding.SendTimeout = TimeSpan.FromSeconds(10)
            ServerBinding.ReceiveTimeout = TimeSpan.MaxValue
            ServerBinding.MaxReceivedMessageSize = 512000 '500k
            ' A connection made by an earlier call is dropped, not left open.
            mChannelFactory?.Abort()
            ' Passing Me as the callback instance routes the service's IHardwareCallback calls to
            ' this object's methods.
            mChannelFactory = New DuplexChannelFactory(Of IHardwareServer)(Me, ServerBinding, ServerAddress)
            mServerChannel = mChannelFactory.CreateChannel
            ' Must follow CreateChannel so that the Closed and Faulted handlers watch the channel
            ' that is actually in use.
            mCommObject = mServerChannel

            ' This first call opens the channel implicitly; mClientHandle and ClientKey are passed
            ' along with the fixed identifier string and ConnectionReference.
            Dim Retval As HardwareReturnCodeEnum = mServerChannel.Register("{ECECA602-9DAB-46F8-8E46-62B24AF38E18}", ConnectionReference, mClientHandle, ClientKey)

            Temp = "Create Channel : " & Retval.ToString
            ___BRDebug.Append(Temp)

            ' Any code other than OK aborts the new factory and is returned unchanged, with the
            ' state set to Disconnected.
            Select Case Retval
                Case HardwareReturnCodeEnum.OK
                    'If connected, subscribe to all my lines
                    If AutoSubscribeToLines Then
                        ' LineConnections is an array snapshot, so list changes during this loop
                        ' do not affect it. Each Subscribe has its own Try, so one failing line
                        ' neither stops the others nor fails Connect.
                        For Each S As ClientLineSubscription In LineConnections
                            Temp = "Subscribing to " & S.Parent.Server.Description & ", line: " & S.RemoteName & " (remote name), " & S.LocalName & " (local name)"
                            ___BRDebug.Append(Temp)
                            Try
                                Retval = mServerChannel.Subscribe(mClientHandle, S.ServerDeviceIndex, S.DeviceLineIndex)
                                Temp = "Subscribe : " & Retval.ToString
                                ___BRDebug.Append(Temp)

                                Select Case Retval
                                    ' Only these two codes raise events; any other non-OK code is
                                    ' just logged.
                                    Case HardwareReturnCodeEnum.DeviceNotAvailable
                                        RaiseEvent DeviceUnavailable(Me, New HardwareServerEventArgs(ClientKey, Server))
                                    Case HardwareReturnCodeEnum.LineNotAvailable
                                        RaiseEvent LineUnavailable(Me, New HardwareServerEventArgs(ClientKey, Server))
                                End Select


                            Catch ex As Exception
                                Temp = "Error subscribing: " & ex.Message
                                ___BRDebug.Append(Temp)
                            End Try

                        Next

                    End If
                    ' OK is returned even when some line subscriptions failed.
                    Connect = HardwareReturnCodeEnum.OK
                    RaiseEvent Connected(Me, EventArgs.Empty)

                Case Else
                    Connect = Retval
                    mChannelFactory.Abort()
            End Select
            mState = If(Connect = HardwareReturnCodeEnum.OK, HardwareClientConnectionStateEnum.Connected, HardwareClientConnectionStateEnum.Disconnected)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            mChannelFactory?.Abort()
            Connect = HardwareReturnCodeEnum.CommunicationError
            mState = HardwareClientConnectionStateEnum.Invalid
        End Try

        ___BRDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' Failures come back as text starting with "Error: " instead of being thrown, and mLastError
    ''' is not updated.
    ''' </summary>
    Public Function AdminQueryState(ByRef Password As String) As String
        Try
            Return mServerChannel.AdminQueryState(Password)
        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing on any failure, including when Connect has not yet created a channel.
    ''' </summary>
    Public Function AdminQueryStateObject(ByRef Password As String) As HardwareServerState
        Try
            Return mServerChannel.AdminQueryStateObject(Password)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetVersion() As Version
        Try
            Return mServerChannel.GetVersion
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on failure and records the message in mLastError.
    ''' </summary>
    Public Function GetAllLineStates(ByRef Password As String) As List(Of CurrentLineState)
        ___BRDebug.EnterMethod()
        Try
            Return mServerChannel.GetAllLineStates(Password)
        Catch ex As Exception
            Dim Temp As String = "Error: " & ex.Message
            ___BRDebug.Append(Temp)
            mLastError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Any exception, including a missing channel, maps to CommunicationError; mLastError is left
    ''' as it was.
    ''' </summary>
    Public Function SubscribeToMonitoring() As HardwareReturnCodeEnum
        ___BRDebug.EnterMethod()
        Try
            Return mServerChannel.SubscribeToMonitoring(Me.ClientHandle)
        Catch ex As Exception
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function
    Public Function UnsubscribeFromMonitoring() As HardwareReturnCodeEnum
        ___BRDebug.EnterMethod()
        Try
            Return mServerChannel.UnsubscribeFromMonitoring(Me.ClientHandle)
        Catch ex As Exception
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    ''' <summary>
    ''' When the channel is Opened, Disconnect unsubscribes each stored line and then unregisters,
    ''' each call in its own Try so one failure does not stop the rest. It then aborts the factory
    ''' in every case, which also tears down the channel.
    ''' </summary>
    Public Function Disconnect() As HardwareReturnCodeEnum
        ___BRDebug.EnterMethod()
        If Me.ConnectionState = HardwareCommunicationState.Opened Then
            'Unsubscribe from all my subscriptions
            For Each S As ClientLineSubscription In LineConnections
                Dim Temp As String = "Unsubscribing to " & S.Parent.Server.Description & ", line: " & S.RemoteName & " (remote name), " & S.LocalName & " (local name)"
                ___BRDebug.Append(Temp)
                Try
                    mServerChannel.Unsubscribe(mClientHandle, S.ServerDeviceIndex, S.DeviceLineIndex)
                Catch ex As Exception
                    Temp = "Error unsubscribing: " & ex.Message
                    ___BRDebug.Append(Temp)
                End Try

            Next

            ___BRDebug.Append("Unregistering...")

            'warn server we're going
            Try
                ' Unregistering comes after the unsubscribes because they all use the same
                ' mClientHandle.
                mServerChannel.UnRegister(mClientHandle, True)
            Catch ex As Exception
                ___BRDebug.Append("Error unregistering: " & ex.Message)
            End Try

        End If

        Try
            ___BRDebug.Append("Aborting server channel")

            Try
                ___BRDebug.Append("Closing server channel factory")
                ' Abort returns at once instead of waiting out the 10-second close timeout. If
                ' Connect never created a factory, this line throws, and the inner Catch returns
                ' CommunicationError with the state set to Invalid.
                mChannelFactory.Abort()

                mState = HardwareClientConnectionStateEnum.Disconnected
                Disconnect = HardwareReturnCodeEnum.OK
                RaiseEvent Disconnected(Me, EventArgs.Empty)
            Catch ex As Exception
                ___BRDebug.Append("Error (inner): " & ex.Message)
                mState = HardwareClientConnectionStateEnum.Invalid
                Disconnect = HardwareReturnCodeEnum.CommunicationError
            Finally
                ' Clearing the factory leaves Dispose nothing to close after a Disconnect.
                mChannelFactory = Nothing
            End Try

        Catch ex As Exception
            ___BRDebug.Append("Error (outer): " & ex.Message)
            mState = HardwareClientConnectionStateEnum.Invalid
            Disconnect = HardwareReturnCodeEnum.CommunicationError
        End Try
        ___BRDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' This and the three Query wrappers below return Nothing on failure and store the message in
    ''' mLastError, so callers must check for Nothing.
    ''' </summary>
    Public Function GetAvailableHardware() As HardwareConfiguration
        Try
            Return mServerChannel.GetAvailableHardware
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function QueryHardware() As HardwareConfiguration

        Try
            Return mServerChannel.QueryHardware
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return Nothing
        End Try

    End Function

    Public Function QueryHardware2() As HardwareConfiguration

        Try
            Return mServerChannel.QueryHardware2
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return Nothing
        End Try

    End Function
    Public Function QueryHardware3() As HardwareConfiguration

        Try
            Return mServerChannel.QueryHardware3
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return Nothing
        End Try

    End Function

    Public Function QueryHardwareSlim() As List(Of HardwareDeviceInformation)

        Try
            Return mServerChannel.QueryHardwareSlim
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' On failure this returns Invalid, which the caller cannot tell apart from a line the server
    ''' itself reports as Invalid without checking LastError.
    ''' </summary>
    Public Function GetLineState(ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareLineStateEnum
        Try
            GetLineState = mServerChannel.GetLineState(mClientHandle, ServiceDeviceNumber, LineNumber)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return HardwareLineStateEnum.Invalid
        End Try
    End Function

    ''' <summary>
    ''' On failure this returns False, the same value as a line that is off.
    ''' </summary>
    Public Function GetLineIsOn(ServiceDeviceNumber As Integer, LineNumber As Integer) As Boolean
        Try
            GetLineIsOn = mServerChannel.GetLineIsOn(mClientHandle, ServiceDeviceNumber, LineNumber)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return False
        End Try
    End Function

    Public Function RegisterHeartbeatLine(ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum
        Try
            Return mServerChannel.RegisterHeartbeatLine(mClientHandle, ServiceDeviceNumber, LineNumber)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    Public Function UnregisterHeartbeatLine(ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum
        Try
            Return mServerChannel.UnregisterHeartbeatLine(mClientHandle, ServiceDeviceNumber, LineNumber)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function


    ''' <summary>
    ''' PulseDuration is passed through as given; the server decides how newState and the duration
    ''' are applied.
    ''' </summary>
    Public Function SetHardwareLine(ServiceDeviceNumber As Integer, LineNumber As Integer, ByVal newState As HardwareLineStateEnum, ByVal PulseDuration As TimeSpan) As HardwareReturnCodeEnum
        Try
            Return mServerChannel.SetHardwareLine(mClientHandle, ServiceDeviceNumber, LineNumber, newState, PulseDuration)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    ''' <summary>
    ''' Talks only to the server and does not add the line to LineConnections, so Connect will not
    ''' subscribe it again after a reconnect.
    ''' </summary>
    Public Function Subscribe(ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum
        Try
            Return mServerChannel.Subscribe(mClientHandle, ServiceDeviceNumber, LineNumber)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function
    ''' <summary>
    ''' currentState is passed by reference straight into the server call.
    ''' </summary>
    Public Function SubscribeWithStateReturn(ServiceDeviceNumber As Integer, LineNumber As Integer, ByRef currentState As Boolean) As HardwareReturnCodeEnum
        Try
            Return mServerChannel.SubscribeWithStateReturn(mClientHandle, ServiceDeviceNumber, LineNumber, currentState)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function
    Public Function Unsubscribe(ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum
        Try
            Return mServerChannel.Unsubscribe(mClientHandle, ServiceDeviceNumber, LineNumber)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message)
            mLastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    ''' <summary>
    ''' Declared without a type, so it returns the UInteger handle boxed as Object.
    ''' </summary>
    Friend ReadOnly Property ClientHandle()
        Get
            Return mClientHandle
        End Get
    End Property
    Public ReadOnly Property LastError As String
        Get
            Return mLastError
        End Get
    End Property
    ''' <summary>
    ''' Returns a copy, so changing the array does not change the subscriptions; use
    ''' AddLineSubscription and RemoveLineSubscription instead.
    ''' </summary>
    Public ReadOnly Property LineConnections As ClientLineSubscription()
        Get
            Return _LineSubscriptions.ToArray
        End Get
    End Property

    ''' <summary>
    ''' Sets Parent when it is missing because the log lines read Parent.Server. Duplicates are
    ''' accepted and each one is subscribed. Returns False only if an exception occurs, including
    ''' one raised by the subscribe in CollectionChanged, and in that case the line is already in
    ''' the list.
    ''' </summary>
    Public Function AddLineSubscription(ByRef line As ClientLineSubscription) As Boolean
        ___BRDebug.EnterMethod()
        Try
            If line.Parent Is Nothing Then
                line.Parent = Me
            End If
            _LineSubscriptions.Add(line)
            AddLineSubscription = True
        Catch ex As Exception
            Dim Temp As String = "Error: " & ex.Message
            ___BRDebug.Append(Temp)
            AddLineSubscription = False
        End Try
        ___BRDebug.ExitMethod()
    End Function
    ''' <summary>
    ''' A line that is not in the list is silently ignored and the result is still True.
    ''' </summary>
    Public Function RemoveLineSubscription(ByRef line As ClientLineSubscription) As Boolean
        ___BRDebug.EnterMethod()
        Try
            _LineSubscriptions.Remove(line)
            RemoveLineSubscription = True
        Catch ex As Exception
            Dim Temp As String = "Error: " & ex.Message
            ___BRDebug.Append(Temp)
            RemoveLineSubscription = False
        End Try
        ___BRDebug.ExitMethod()
    End Function
    ''' <summary>
    ''' Clear raises a Reset with no OldItems, so no Unsubscribe calls reach the server for the
    ''' cleared lines, and a later Disconnect has none left to unsubscribe.
    ''' </summary>
    Public Function ClearSubscriptions() As Boolean
        ___BRDebug.EnterMethod()
        Try
            _LineSubscriptions.Clear()
            ClearSubscriptions = True
        Catch ex As Exception
            Dim Temp As String = "Error: " & ex.Message
            ___BRDebug.Append(Temp)
            ClearSubscriptions = False
        End Try
        ___BRDebug.ExitMethod()
    End Function


    ''' <summary>
    ''' Returns Closed when no channel exists or reading the state throws; otherwise it returns the
    ''' channel's own state.
    ''' </summary>
    Public ReadOnly Property ConnectionState As HardwareCommunicationState
        Get
            Dim Retval As HardwareCommunicationState = HardwareCommunicationState.Closed
            Try
                If Me.mServerChannel Is Nothing Then
                    Retval = HardwareCommunicationState.Closed
                Else
                    Retval = CType(mServerChannel, System.ServiceModel.ICommunicationObject).State
                End If
            Catch ex As Exception

            End Try
            Return Retval
        End Get
    End Property

    ''' <summary>
    ''' Only while the channel is Opened, each added line is subscribed and each removed line is
    ''' unsubscribed. Return codes are ignored, and exceptions propagate to the Add, Remove or Clear
    ''' call that caused them.
    ''' </summary>
    Private Sub _LineSubscriptions_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _LineSubscriptions.CollectionChanged
        ___BRDebug.EnterMethod()
        If Me.ConnectionState = HardwareCommunicationState.Opened Then

            If Not e.NewItems Is Nothing Then
                For Each T As ClientLineSubscription In e.NewItems
                    Dim Temp As String = "Subscribing to " & T.Parent.Server.Description & ", line: " & T.RemoteName & " (remote name), " & T.LocalName & " (local name)"
                    ___BRDebug.Append(Temp)
                    mServerChannel.Subscribe(mClientHandle, T.ServerDeviceIndex, T.DeviceLineIndex)
                Next
            End If

            If Not e.OldItems Is Nothing Then
                For Each T As ClientLineSubscription In e.OldItems
                    Dim Temp As String = "Unsubscribing to " & T.Parent.Server.Description & ", line: " & T.RemoteName & " (remote name), " & T.LocalName & " (local name)"
                    ___BRDebug.Append(Temp)
                    mServerChannel.Unsubscribe(mClientHandle, T.ServerDeviceIndex, T.DeviceLineIndex)
                Next
            End If

        End If
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Returns False without logging when no channel exists. Otherwise it returns True only for an
    ''' OK reply, and any completed call clears mLastError even when the reply is not OK.
    ''' </summary>
    Public Function Ping() As Boolean
        If mServerChannel Is Nothing Then Return False

        ___BRDebug.EnterMethod()
        Try
            Ping = (mServerChannel.Ping(mClientHandle) = HardwareReturnCodeEnum.OK)
            mLastError = ""
        Catch ex As Exception
            Dim Temp As String = "Error: " & ex.Message
            ___BRDebug.Append(Temp)
            Ping = False
        End Try
        ___BRDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' Called by the service; only forwards the new configuration as an event.
    ''' </summary>
    Public Sub HardwareConfigurationChanged(NewConfig As HardwareConfiguration) Implements IHardwareCallback.HardwareConfigurationChanged
        RaiseEvent ConfigurationChanged(Me, New HardwareConfigEventArgs(NewConfig))
    End Sub

#End Region


#Region "IDisposable Support"
    ''' <summary>
    ''' Once set, later Dispose calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If mChannelFactory IsNot Nothing Then
                    Try
                        mChannelFactory.Close()
                    Catch ex As Exception
                        mChannelFactory.Abort()
                    End Try
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


#Region "Comm Object Events"
    ''' <summary>
    ''' Passes channel closes, whether caused by Abort or by the remote side, to subscribers as
    ''' Disconnected.
    ''' </summary>
    Private Sub mCommObject_Closed(sender As Object, e As EventArgs) Handles mCommObject.Closed
        RaiseEvent Disconnected(Me, e)
    End Sub

    Private Sub mCommObject_Closing(sender As Object, e As EventArgs) Handles mCommObject.Closing
    End Sub

    ''' <summary>
    ''' After a fault, ConnectionState reports Faulted until Connect replaces the factory and
    ''' channel.
    ''' </summary>
    Private Sub mCommObject_Faulted(sender As Object, e As EventArgs) Handles mCommObject.Faulted
        RaiseEvent Faulted(Me, e)
    End Sub

    Private Sub mCommObject_Opened(sender As Object, e As EventArgs) Handles mCommObject.Opened
    End Sub

    Private Sub mCommObject_Opening(sender As Object, e As EventArgs) Handles mCommObject.Opening
    End Sub
#End Region

End Class
