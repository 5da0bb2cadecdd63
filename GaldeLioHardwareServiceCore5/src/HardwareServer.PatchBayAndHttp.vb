Option Explicit On
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.Xml
Imports System.IO
Imports System.Net
Imports GaldeLio.Common5
Imports Serilog
Imports Serilog.Sinks.File
Imports System.Net.Sockets
Imports Serilog.Formatting.Display
Imports Serilog.Formatting
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Microsoft.Owin
Imports System.Collections.Concurrent
Imports Microsoft.Owin.Cors
Imports Microsoft.Owin.Hosting
Imports System.Runtime.Serialization

Partial Public NotInheritable Class HardwareServer : Implements IHardwareServer, IDisposable

    Public Delegate Sub ClientCommunicationErrorEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientQueryHardwareEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientRegisteredEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientSetHardwareLineEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientSubscribeEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientTimedOutEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientUnregisteredEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientUnsubscribeEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClosedEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub FaultedEventHandler(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Set the patchbay configuration, updating mPatchBay with the 
    ''' new configuration and then writing the hardware server configuration to disk.
    ''' </summary>
    ''' <param name="config">The configuration to set.</param>
    ''' <returns>A result.</returns>
    Public Function SetPatchBayConfiguration(config As PatchBay) As HardwareReturnCodeEnum Implements IHardwareServer.SetPatchBayConfiguration
        ' The in-memory patch bay is replaced first, so it stays replaced even when the directory
        ' step below fails.
        mPatchBay = config
        ' Now write out the hardware server configuration for the next time.
        Dim configPath As String
        ' The trailing backslash lets the file name be appended directly further down.
        configPath = GetLocalFilesDirectory(mProfileName) & "\Hardware Service v5\"

        Try
            ' Does nothing if the directory already exists, so repeated saves reuse it.
            Directory.CreateDirectory(configPath)
        Catch ex As Exception
            ___BRDebug.ExitMethod("Create directory failed : " & ex.Message)
            Return HardwareReturnCodeEnum.FAIL_GENERAL
        End Try

        configPath = configPath & "HardwareService5.xml"
        ' Only a directory failure returns FAIL_GENERAL. The outcome of this write does not change
        ' the result.
        WriteConfiguration(mProfileName, mConfig, configPath)

        Return HardwareReturnCodeEnum.OK
    End Function

    ''' <summary>
    ''' Determine the version of this Data Library.
    ''' </summary>
    ''' <returns>The version number of the hardware server implemented by this Data Library.</returns>
    Public Function GetVersion() As Version Implements IHardwareServer.GetVersion
        ' This reads the version of the assembly containing this code, not of the hosting
        ' executable.
        Dim myAssembly As Assembly = Assembly.GetExecutingAssembly
        Dim assemblyName As AssemblyName = myAssembly.GetName
        Return assemblyName.Version
    End Function

    ''' <summary>
    ''' Startup the HTTP listener to enable use with UI clients (only supports Get commands at this point).
    ''' </summary>
    Private Sub StartupHttpListener()
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "StartupHttpListener", "D:\Developer\Repos\Hardware5\HardwareServiceCore5\HardwareServer.vb", 3288)
        ' Now startup the HTTP listener
        Dim port As Integer = HARDCORE_SR_PORT
        Dim baseAddress As String = $"http://+:{port}/{ServiceBasePath}/"

        Try
            Try
                ' A start failure is only logged, never thrown. _WebAppHost then stays Nothing,
                ' and ShutdownHttpListener has nothing to dispose.
                _WebAppHost = WebApp.Start(Of StartupWebApp)(url:=baseAddress)
                AddServerLogEntry(Nothing, $"Started the HTTP listener on port {HARDCORE_SR_PORT}", HardwareServerLogEntry.StatusEnum.OK)
            Catch ex As Exception
                AddServerLogEntry(Nothing, $"Could not start the HTTP listener to listen for HTTP Get commands on port {HARDCORE_SR_PORT}: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            End Try
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "StartupHttpListener", "D:\Developer\Repos\Hardware5\HardwareServiceCore5\HardwareServer.vb", 3303)
        End Try
    End Sub

    ''' <summary>
    ''' Cleanup the HttpListener instance
    ''' </summary>
    Public Sub ShutdownHttpListener()
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ShutdownHttpListener", "D:\Developer\Repos\Hardware5\HardwareServiceCore5\HardwareServer.vb", 3310)
        ' This can be called when startup failed. Clearing the field makes a repeated call do
        ' nothing.
        _WebAppHost?.Dispose()
        _WebAppHost = Nothing
        ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ShutdownHttpListener", "D:\Developer\Repos\Hardware5\HardwareServiceCore5\HardwareServer.vb", 3315)
    End Sub

End Class

''' <summary>
''' A data contract class representing a single log entry on the hardware server.
''' </summary>
<DataContract> Public Class HardwareServerLogEntry
    <DataMember> Public Timestamp As Date
    <DataMember> Public EventText As String
    <DataMember> Public Status As StatusEnum
    <DataMember> Public Client As ClientConnectionInfo

    Public Sub New(text As String, status As StatusEnum, client As ClientConnectionInfo)
        ' Local time, not UTC.
        Me.Timestamp = Now
        Me.EventText = text
        Me.Status = status
        Me.Client = client
    End Sub

    ''' <summary>
    ''' Underlying values are OK = 0 and Error = 1. Reordering the members changes these numbers.
    ''' </summary>
    Public Enum StatusEnum As Integer
        OK
        [Error]
    End Enum
End Class

''' <summary>
''' A data contract class representing a snapshot of the state of a hardware server.
''' </summary>
<DataContract> Public Class HardwareServerState
    <DataMember> Public StartTime As Date
    ''' <summary>
    ''' DataContractSerializer does not run field initializers when deserializing, so lists missing
    ''' from the payload come back as Nothing.
    ''' </summary>
    <DataMember> Public Devices As New List(Of DeviceBase)
    <DataMember> Public Clients As New List(Of ClientConnectionInfo)
    <DataMember> Public ServerVersion As Version
    <DataMember> Public ServerEvents As New List(Of HardwareServerLogEntry)
End Class
