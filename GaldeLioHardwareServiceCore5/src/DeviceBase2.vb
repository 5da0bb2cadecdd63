' Abstract DeviceBase subclass that adds no members and names three more serialisable device
' types.
Imports System.Runtime.Serialization
Imports GaldeLio.Common5

<DataContract, KnownType(GetType(BRSwitcherDevice)),
        KnownType(GetType(ReceiveAEQVirtualGPO)), KnownType(GetType(SendAEQVirtualGPI))>
<DebuggerDisplay("{Description}")>
Public MustInherit Class DeviceBase2
    Inherits DeviceBase

End Class
