Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports Automation.BDaq

''' <summary>
''' Keeps client connections and re-raises their hardware and shutdown events, so listeners
''' subscribe once here instead of to each connection.
''' </summary>
Public NotInheritable Class Connections

    ''' <summary>
    ''' Holds the collection of MinimumApi connections in our list
    ''' </summary>
    ''' <remarks></remarks>
    Private mConnections As New List(Of Connection)

    ''' <summary>
    ''' Handles the adding of the MinimumApi connection to our list
    ''' </summary>
    ''' <param name="connection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddConnection(ByRef connection As Connection) As Boolean
        ___BRDebug.EnterMethod()
        Try
            Me.mConnections.Add(connection)
            AddHandler connection.OnHardwareEvents, AddressOf ClientHardwareEvents
            AddHandler connection.OnServiceTerminating, AddressOf ServiceTerminating
            ' Nothing stops the same connection being added twice. Each add attaches another pair
            ' of handlers, so its events would be relayed once per add.
            AddConnection = True
        Catch ex As Exception
            ___BRDebug.Append("Error: " & ex.Message, DebugMode.Normal, DebugIndent.None)
            AddConnection = False
        End Try
        ___BRDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' This returns the live list, not a copy. Adding or removing through it bypasses the handler
    ''' wiring in AddConnection and RemoveConnection.
    ''' </summary>
    Public ReadOnly Property Connections As List(Of Connection)
        Get
            Return mConnections
        End Get
    End Property

    ''' <summary>
    ''' Removes the connection from the list
    ''' also removes any event handlers
    ''' </summary>
    ''' <param name="connection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveConnection(ByRef connection As Connection) As Boolean
        ___BRDebug.EnterMethod()
        Try
            ' A Nothing connection is ignored and still reports True.
            If connection IsNot Nothing Then
                RemoveHandler connection.OnHardwareEvents, AddressOf ClientHardwareEvents
                RemoveHandler connection.OnServiceTerminating, AddressOf ServiceTerminating
                ' List.Remove drops only the first matching entry, and the handlers above are
                ' detached once. This balances a single AddConnection call.
                Me.mConnections.Remove(connection)
            End If
            RemoveConnection = True
        Catch ex As Exception
            ___BRDebug.Append("Error: " & ex.Message, DebugMode.Normal, DebugIndent.None)
            RemoveConnection = False
        End Try
        ___BRDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' Raised when a MinimumApi based client reports hardware events
    ''' </summary>
    ''' <remarks></remarks>
    Public Event OnHardwareEvents(ByVal sender As Object, ByVal e As HardwareEventArgs)
    ''' <summary>
    ''' Called by the MinimumApi connection class when it raises a HardwareEvents event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub ClientHardwareEvents(ByVal sender As Object, ByVal e As HardwareEventArgs)
        ' The sender is passed through unchanged, so listeners see the originating connection, not
        ' this class.
        RaiseEvent OnHardwareEvents(sender, e)
    End Sub

    ''' <summary>
    ''' Raised when a MinimumApi based client wants the calling service to shutdown
    ''' </summary>
    ''' <remarks></remarks>
    Public Event OnServiceTerminating(ByVal sender As Object, ByVal e As HardwareServerEventArgs)
    ''' <summary>
    ''' Called by the MinimumApi connection class when it raises a ServiceTerminate event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub ServiceTerminating(ByVal sender As Object, ByVal e As HardwareServerEventArgs)
        RaiseEvent OnServiceTerminating(sender, e)
    End Sub

End Class

''' <summary>
''' Links one server device and line pair to its owning connection. Parent must be set before
''' Subscribe or SubscribeWithStateReturn is called.
''' </summary>
Public NotInheritable Class ClientLineSubscription
    ''' <summary>
    ''' The host line subscription Reference
    ''' </summary>
    Public Property Reference As Integer = 0
    ''' <summary>
    ''' Service device ServiceDeviceIndex
    ''' </summary>
    Public Property ServerDeviceIndex As Integer = -1
    ''' <summary>
    ''' Device line ServiceDeviceIndex
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DeviceLineIndex As Integer = -1
    ''' <summary>
    ''' The device name according to the device we are connecting to.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DeviceName As String = ""
    ''' <summary>
    ''' The line name
    ''' </summary>
    Public Property RemoteName As String = ""
    ''' <summary>
    ''' The custom name within the guidance
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LocalName As String = ""
    ''' <summary>
    ''' The server info pointing to the host service. Not sent with a client's details, as the
    ''' connection lives only in the client.
    ''' </summary>
    ''' <remarks></remarks>
    <IgnoreDataMember>
    Public Property Parent As Connection
    ''' <summary>
    ''' A store for any last known error
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LastError As String = ""
    ''' <summary>
    ''' The Type of line.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LineType As HardwareLineTypeEnum
    ''' <summary>
    ''' A colour variable used in the Guidance tab in the user application to identify each computer.
    ''' Clients have their own colour
    ''' Certain clients don't have colours assigned to them (Such as KickOff, Off Air etc) In this case, the colour lookup is redirected back to the previous or server
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Colour As System.Drawing.Color
    Public Property Tag As Object
    Public Property Tag2 As Object

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByRef newServerDeviceIndex As Integer, ByRef newDeviceLineIndex As Integer)
        MyBase.New()
        'The device ServiceDeviceIndex controls are mapped to in the interface
        'set by the user control hardware linking system
        ServerDeviceIndex = newServerDeviceIndex
        'The line ServiceDeviceIndex to link the control to
        DeviceLineIndex = newDeviceLineIndex
    End Sub

    ''' <summary>
    ''' Calls the server and performs a line subscription request, as we are using the config based model
    ''' A line subscription matches a channel to a hw line
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Subscribe() As HardwareReturnCodeEnum
        ___BRDebug.EnterMethod()
        Try
            ' If Parent is Nothing, the exception is caught below and the call returns
            ' CommunicationError.
            Subscribe = Me.Parent.Subscribe(Me.ServerDeviceIndex, Me.DeviceLineIndex)
            ' LastError is cleared whenever the call does not throw, even if it returns a failure
            ' code.
            Me.LastError = ""
        Catch ex As Exception
            ___BRDebug.ReportError("Subscribing to a Line", ex, True)
            Subscribe = HardwareReturnCodeEnum.CommunicationError
            Me.LastError = ex.Message
        End Try
        ___BRDebug.ExitMethod()
    End Function
    ''' <summary>
    ''' Subscribes and gets the current state of the line
    ''' </summary>
    ''' <param name="currentLineState"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SubscribeWithStateReturn(ByRef currentLineState As Boolean) As HardwareReturnCodeEnum
        ___BRDebug.EnterMethod()
        Try
            ' If this throws, currentLineState keeps whatever value the call had left in it.
            Dim result As HardwareReturnCodeEnum = Me.Parent.SubscribeWithStateReturn(Me.ServerDeviceIndex, Me.DeviceLineIndex, currentLineState)
            Me.LastError = ""
            Return result
        Catch ex As Exception
            ___BRDebug.ReportError("Subscribing to a Line and returning State", ex, True)
            Me.LastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        Finally
            ' Finally makes ExitMethod run on both the success and error returns.
            ___BRDebug.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Compares two instances
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Equals(obj As Object) As Boolean

        Dim other As ClientLineSubscription = TryCast(obj, ClientLineSubscription)

        If other Is Nothing Then
            Return False
        Else
            'check references
            If Me.Parent Is Nothing Then
                Return False
            End If
            If Me.Parent.Server Is Nothing Then
                Return False
            End If
            If other.Parent Is Nothing Then
                Return False
            End If
            If other.Parent.Server Is Nothing Then
                Return False
            End If

            ' Only the server Reference, the two indexes and Colour decide equality. Reference,
            ' the names, LineType and the tags are ignored.
            If Me.Parent.Server.Reference <> other.Parent.Server.Reference Then
                Return False
            End If

            'check ServiceDeviceIndex
            If Me.ServerDeviceIndex <> other.ServerDeviceIndex Then
                Return False
            End If
            If Me.DeviceLineIndex <> other.DeviceLineIndex Then
                Return False
            End If

            ' Color equality also separates a named colour from an unnamed one with the same ARGB
            ' value.
            If Object.Equals(Me.Colour, other.Colour) = False Then
                Return False
            End If

            Return True

        End If

    End Function

End Class

''' <summary>
''' This is raised when a configuration change has occured to the hardware. This information is used to reflect capabilities to drive the design of the software.
''' </summary>
Public NotInheritable Class HardwareConfigEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Holds the caller's configuration object itself, so later changes to it are visible to
    ''' listeners.
    ''' </summary>
    Protected Friend Config As HardwareConfiguration

    Public Sub New(ByRef clsConfig As HardwareConfiguration)
        MyBase.New()
        Config = clsConfig
    End Sub

End Class

''' <summary>
''' A line change sent to clients. DataContractSerializer does not run constructors or property
''' initialisers, so values after deserialisation come only from the message.
''' </summary>
<DataContract()>
<DebuggerDisplay("Device:{ServiceDeviceIndex} Line:{DeviceLineIndex} ON={IsOn}")>
Public NotInheritable Class HardwareEvent

    <DataMember()>
    Public Property ServiceDeviceIndex As Integer = -1
    <DataMember()>
    Public Property DeviceLineIndex As Integer = -1
    <DataMember()>
    Public Property NewState As HardwareLineStateEnum
    <DataMember()>
    Public Property PreviousState As HardwareLineStateEnum
    <DataMember()>
    Public Property IsOn As Boolean
    <DataMember()>
    Public Property WasOn As Boolean
    <DataMember()>
    Public Property Timestamp As DateTime
    <DataMember()>
    Public Property Server As ServerInfo
    ''' <summary>
    ''' Passes the line type to the client. Resolves #2136
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DataMember()>
    Friend Property LineType As HardwareLineTypeEnum = HardwareLineTypeEnum.Unused

    Public Sub New()

    End Sub

    ''' <summary>
    ''' IsOn and WasOn are taken as given, not derived from the states, and LineType is left as
    ''' Unused.
    ''' </summary>
    Public Sub New(ByRef ServiceDeviceNumber As Integer, ByRef iLineNumber As Integer, iNewState As HardwareLineStateEnum, ByRef iPreviousState As HardwareLineStateEnum, ByRef bIsOn As Boolean, ByRef bWasOn As Boolean, ByRef dtEventTime As DateTime, ByRef serverInfo As ServerInfo)
        MyBase.New()
        Me.ServiceDeviceIndex = ServiceDeviceNumber
        Me.DeviceLineIndex = iLineNumber
        Me.NewState = iNewState
        Me.PreviousState = iPreviousState
        Me.Timestamp = dtEventTime
        Me.Server = serverInfo
        Me.IsOn = bIsOn
        Me.WasOn = bWasOn
    End Sub

    Public Sub New(ByRef theDevice As DeviceBase, ByRef theLine As Line, ByRef serverInfo As ServerInfo)
        MyBase.New()
        Me.ServiceDeviceIndex = theDevice.DeviceReference
        Me.DeviceLineIndex = theLine.LineIndex
        Me.NewState = theLine.State
        Me.PreviousState = theLine.PreviousState
        Me.LineType = theLine.LineType
        ' The time is taken when the event is built, in local time, not when the line changed.
        Me.Timestamp = Now
        Me.Server = serverInfo
        Me.IsOn = theLine.IsOn
        Me.WasOn = theLine.WasOn
    End Sub

End Class

<DataContract()>
Public NotInheritable Class HardwareEventArgs
    Inherits EventArgs

    <DataMember()>
    Public Property ClientKey As String = ""
    <DataMember()>
    Public Property Events As List(Of HardwareEvent)

    ''' <summary>
    ''' Events is never Nothing after this constructor: a Nothing list becomes an empty one. A
    ''' passed list is kept as is, so the caller's later changes show up here.
    ''' </summary>
    Public Sub New(ByRef sClientKey As String, ByRef NewEvents As List(Of HardwareEvent))
        MyBase.New()
        If NewEvents IsNot Nothing Then
            Events = NewEvents
        Else
            Events = New List(Of HardwareEvent)
        End If

        Me.ClientKey = sClientKey

    End Sub

End Class
