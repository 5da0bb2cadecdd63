Imports System.ServiceModel
Imports GaldeLio.Common5

''' <summary>
''' Defines the functions available to HardwareCore
''' </summary>
<ServiceContract([SessionMode]:=SessionMode.Required)>
Public Interface IHardwareCallback


    ''' <summary>
    ''' A client should subscribe to a hardware line. Once subscribed, any changes in state of that
    ''' line will be pushed to the client via this method.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub HardwareEvents(ByVal ClientKey As String, ByVal Events As List(Of HardwareEvent))

    ''' <summary>
    ''' When the hardware server is about to be shut down it must inform all clients to un-register
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub ServiceTerminating()

    ''' <summary>
    ''' One-way, so the service gets no reply and never sees exceptions raised in the client's
    ''' handler. The whole HardwareConfiguration is passed.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub HardwareConfigurationChanged(ByVal NewConfig As HardwareConfiguration)

End Interface
