Imports System.Runtime.Serialization

''' <summary>
''' Provides configuration information for connecting to a server. The class may need to be extended for additional hardware
''' device types.
''' </summary>
<DataContract()>
Public NotInheritable Class ServerInfo

    ''' <summary>
    ''' Represents the unique reference to the configuration record, stored in the database.
    ''' </summary>
    <DataMember()>
    Public Property Reference As Integer = 0

    ''' <summary>
    ''' Represents the IP address of the server.
    ''' </summary>
    <DataMember()>
    Public Property Address As String = ""

    ''' <summary>
    ''' Represents the IP port.
    ''' </summary>
    <DataMember()>
    Public Property Port As Integer = Hardware.DefaultPort

    ''' <summary>
    ''' Holds the description for the service.
    ''' </summary>
    <DataMember()>
    Public Property Description As String = ""

    ''' <summary>
    ''' Represents the time taken to open the service channel.
    ''' </summary>
    <DataMember()>
    Public Property OpenTimeout As TimeSpan = TimeSpan.FromSeconds(20)


    ''' <summary>
    ''' Represents the time taken to close the service channel.
    ''' </summary>
    <DataMember()>
    Public Property CloseTimeout As TimeSpan = TimeSpan.FromSeconds(20)

    ''' <summary>
    ''' Represents a friendly description of the server.
    ''' </summary>
    <IgnoreDataMember()>
    Public ReadOnly Property LongDescription As String
        Get
            ' Example: Description "Studio A" and Address "host1" give "Studio A (host1)"; an
            ' empty Description leaves a leading space.
            Dim buf As String = Me.Description
            buf += " (" & Me.Address & ")"
            Return buf
        End Get
    End Property


    ''' <summary>
    ''' DataContractSerializer does not run constructors or initializers, so members missing
    ''' from a message come out as 0, Nothing or a zero TimeSpan, not the values set above.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Initialises the properties from the parameter values.
    ''' </summary>
    ''' <param name="ID">Represents the ID (reference) of the config record in the database.</param>
    ''' <param name="sAddress">Represents the IP address of the server.</param>
    ''' <param name="desc">Holds the description for the service.</param>
    ''' <param name="iPort">Holds the port.</param>
    Public Sub New(ByRef ID As Integer, ByRef sAddress As String, ByRef desc As String, Optional ByRef iPort As Integer = Hardware.DefaultPort)
        ' Parameters are ByRef but never assigned, so callers' variables are unchanged. The
        ' iPort default matches the Port initial value.
        Me.New()
        Me.Reference = ID
        Me.Address = sAddress
        Me.Description = desc
        Me.Port = iPort
    End Sub
End Class
