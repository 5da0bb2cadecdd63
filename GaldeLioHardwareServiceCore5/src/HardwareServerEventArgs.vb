Imports System.Runtime.Serialization

''' <summary>
''' Server is a public field rather than a property; its DataMember attribute still includes it
''' in the contract.
''' </summary>
<DataContract()> _
Public NotInheritable Class HardwareServerEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Represents the unique id (guid) of the client.
    ''' </summary>
    <DataMember()>
    Public Property ClientKey As String

    ''' <summary>
    ''' Holds the server.
    ''' </summary>
    <DataMember()>
    Public Server As ServerInfo

    ''' <summary>
    ''' Supplies the event arguments with a client key and server.
    ''' </summary>
    ''' <param name="sClientKey">The client key.</param>
    ''' <param name="objServer">The server.</param>
    Public Sub New(ByRef sClientKey As String, ByRef objServer As ServerInfo)
        ' ServerInfo is a class, so this holds the caller's instance, and later changes to it
        ' show here.
        Me.Server = objServer
        Me.ClientKey = sClientKey
    End Sub
End Class
