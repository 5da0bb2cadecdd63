' Holds the server-side record for one connected client: its handle, callback, endpoint, last
' contact time, log entries and a list of (service device number, line number) pairs it subscribes
' to. All subscription methods work on that one list of tuples. AddSubscription refuses a pair
' that is already present. RemoveSubscription drops every copy of a pair, and the SubscribesTo
' queries scan the list in order. The class is a data contract, but the callback is excluded from
' serialization, so a deserialized copy returns Nothing from Callback.
Imports System.Runtime.Serialization
''' <summary>
''' Used to track signalr client_connect and disconnect
''' </summary>
''' <remarks></remarks>
<DataContract>
Public NotInheritable Class ClientConnectionInfo

    ''' <summary>
    ''' Leaves ClientHandle at Hardware.InvalidClientHandle and the callback at Nothing, so the
    ''' object carries no live client until those are set.
    ''' </summary>
    Public Sub New()
        mDeviceLines = New List(Of Tuple(Of Integer, Integer))
    End Sub

    ''' <summary>
    ''' Both constructors create mDeviceLines, which AddSubscription, RemoveSubscription and
    ''' ClearSubscriptions need; the SubscribesTo checks return False without it.
    ''' </summary>
    Public Sub New(ByRef iClientHandle As UInteger, ByRef callback As IHardwareCallback, ByRef sClientIDKey As String)
        ClientHandle = iClientHandle
        mCallback = callback
        ClientIdKey = sClientIDKey
        mDeviceLines = New List(Of Tuple(Of Integer, Integer))
    End Sub

    <DataMember>
    Public Property ClientHandle As UInteger = Hardware.InvalidClientHandle

    <DataMember>
    Public Property HeartbeatLine As ClientLineSubscription

    <DataMember>
    Public Property ClientIdKey As String

    <DataMember>
    Public Property SubscribesToMonitoring As Boolean

    ''' <summary>
    ''' Only the second constructor sets this, and no setter exists.
    ''' </summary>
    <IgnoreDataMember>
    Private mCallback As IHardwareCallback

    'Client IP Communication end
    <DataMember>
    Private mEndPoint As Net.IPEndPoint

    'If unknown, last time heard from remote, we reset
    <DataMember>
    Private mLastCommTime As Date

    <DataMember>
    Public Property TheirConnectionReference As String = ""

    <DataMember>
    Public Property ConnectTime As Date

    'Stores subscribed lines
    <DataMember>
    Private mDeviceLines As List(Of Tuple(Of Integer, Integer))

    <DataMember>
    Private mLogEvents As New List(Of HardwareServerLogEntry)

    Public Property LogEvents As List(Of HardwareServerLogEntry)
        Get
            Return mLogEvents
        End Get
        Set(ByVal value As List(Of HardwareServerLogEntry))
            mLogEvents = value
        End Set
    End Property

    Public Property LastCommunicationTime As Date
        Get
            Return mLastCommTime
        End Get
        Set(ByVal value As Date)
            mLastCommTime = value
        End Set
    End Property

    Public Function ClearSubscriptions() As Boolean
        mDeviceLines.Clear()
        Return True
    End Function

    Public Function AddSubscription(ByRef ServiceDeviceNumber As Integer, ByRef LineNumber As Integer) As Boolean
        Dim newTuple As New Tuple(Of Integer, Integer)(ServiceDeviceNumber, LineNumber)
        ' Tuple compares by value, so a new (3, 5) matches an existing (3, 5) and the call returns
        ' False without adding a duplicate.
        If mDeviceLines.Contains(newTuple) Then
            'already subscribed
            Return False
        Else
            mDeviceLines.Add(newTuple)
            Return True
        End If

    End Function

    Public Function RemoveSubscription(ByRef ServiceDeviceNumber As Integer, ByRef LineNumber As Integer) As Boolean
        'so there could be more than one.
        Dim matches As New List(Of Tuple(Of Integer, Integer))
        ' Matches are gathered first because removing from a List inside its own For Each would
        ' throw InvalidOperationException.
        For Each subscribeLine In mDeviceLines
            If subscribeLine.Item1 = ServiceDeviceNumber AndAlso subscribeLine.Item2 = LineNumber Then
                matches.Add(subscribeLine)
            End If
        Next
        For Each match In matches
            ' Remove deletes the first equal tuple on each pass, and matches holds one entry per
            ' copy, so every duplicate goes; the result is True even when nothing matched.
            mDeviceLines.Remove(match)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Example: with {(1, 2), (1, 4)} stored, SubscribesToLine(1, 3) is False while
    ''' SubscribesToDevice(1) is True.
    ''' </summary>
    Public Function SubscribesToLine(ServiceDeviceNumber As Integer, LineNumber As Integer) As Boolean
        If mDeviceLines Is Nothing OrElse mDeviceLines.Count = 0 Then
            Return False
        End If
        For Each subscription In mDeviceLines
            If subscription.Item1 = ServiceDeviceNumber AndAlso subscription.Item2 = LineNumber Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function SubscribesToDevice(ServiceDeviceNumber As Integer) As Boolean
        If mDeviceLines Is Nothing OrElse mDeviceLines.Count = 0 Then
            Return False
        End If

        For Each subscription In mDeviceLines
            If subscription.Item1 = ServiceDeviceNumber Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function Callback() As IHardwareCallback
        Return mCallback
    End Function

    Public Property IPEndpoint As Net.IPEndPoint
        Get
            Return mEndPoint
        End Get
        Set(ByVal value As Net.IPEndPoint)
            mEndPoint = value
        End Set
    End Property

    ''' <summary>
    ''' Hands out the stored list itself, so a caller that adds to it bypasses AddSubscription's
    ''' duplicate check.
    ''' </summary>
    Public ReadOnly Property Subscriptions As List(Of Tuple(Of Integer, Integer))
        Get
            Return mDeviceLines
        End Get
    End Property

End Class
