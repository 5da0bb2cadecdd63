' Holds the hardware service's shared constants and a few static helpers. ProfilePath and
' InitDebug both go through BRDebug: ProfilePath logs its entry, exit and result, and InitDebug
' hands BRDebug the process command line. TCPPortRange clamps a port number into range.
' SetReliableSession applies session settings through reflection, so one call works whether or not
' the binding's property has a setter.
Imports GaldeLio.Common5

Public NotInheritable Class Hardware
  Public Const ServerAddressPrefix = "net.tcp://"
  Public Const ServerAddressSuffix = "/GaldeLio.HardwareService5"
  Friend Const POSFACTOR As Single = 16383.75
  Public Const InvalidClientHandle As UInteger = 666666 ' Meh!
  Public Const MaxDevices As Integer = 1000
  Public Const MaxBmcmDevices As Integer = 10
  Public Const MaxLines As Integer = 100
  Public Const MaxClients As Integer = 256
  Public Const ConfigFilename As String = "HardwareService5.xml"
  Public Const HardwareServiceName As String = "GaldeLio Hardware Service v5"
  Public Const DefaultPort As Integer = 12542
  Public Const RegistryKey As String = "SOFTWARE\GaldeLio\HardwareService v5"
  Public Const CommandTerminator As String = "|"
  Public Const PacketTerminator As String = vbCr
  Public Const DefaultAeqPort As Integer = 2001
  Public Const AeqCommand As String = "AEQ_RUN:"
  Public Const AeqAck As String = "AEQ_ACK:"

  ''' <summary>
  ''' Joins the machine-wide application data folder, GaldeLio\Profiles\ and the profile name
  ''' exactly as passed in.
  ''' </summary>
  Public Shared ReadOnly Property ProfilePath(ProfileName) As String
    Get
      BRDebug.EnterMethod()
      '
      Dim result As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) &
                      "\" & "GaldeLio\Profiles\" & ProfileName
      '
      Dim msg As String = "Profile path is " & result
      BRDebug.ExitMethod(msg)
      Return result
    End Get
  End Property

  ''' <summary>
  ''' Clamps Value to the range of a TCP port: -5 gives 0, 70000 gives 65535, and 12542 comes back
  ''' unchanged. Value is only read here.
  ''' </summary>
  Friend Shared Function TCPPortRange(ByRef Value As Integer) As Integer
    Select Case True
      Case Value < 0
        Return 0
      Case Value > UInt16.MaxValue
        Return UInt16.MaxValue
      Case Else
        Return Value
    End Select
  End Function

  ''' <summary>
  ''' Gives the binding its reliable session settings where the runtime lets them be set (Mono's
  ''' NetTcpBinding has no setter for ReliableSession, and there the binding keeps its own).
  ''' </summary>
  Public Shared Sub SetReliableSession(binding As ServiceModel.NetTcpBinding, session As ServiceModel.OptionalReliableSession)
    ' If the property or its setter is missing, the null-conditional operators turn the whole call
    ' into a no-op instead of an exception.
    Dim setter As Reflection.MethodInfo = GetType(ServiceModel.NetTcpBinding).GetProperty("ReliableSession")?.GetSetMethod()
    setter?.Invoke(binding, {session})
  End Sub

  Public Shared Sub InitDebug(ByVal customFilePart As String)
    Dim args As List(Of String) = Environment.GetCommandLineArgs().ToList()
    BRDebug.InitDebug(customFilePart, args)
  End Sub

End Class
