Imports System.Runtime.Serialization

''' <summary>
''' A snapshot of one line's state, as GetAllLineStates returns it.
''' </summary>
<DataContract>
Public NotInheritable Class CurrentLineState
    <DataMember> Public Property LineIndex As Integer
    <DataMember> Public Property LineType As HardwareLineTypeEnum
    <DataMember> Public Property State As HardwareLineStateEnum
    <DataMember> Public Property IsOn As Boolean
    <DataMember> Public Property Description As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies the line's five data-member values into this snapshot. Each is a value type or a
    ''' string, so later changes to the line do not alter the snapshot. A Nothing line throws at the
    ''' first read.
    ''' </summary>
    Public Sub Copy(line As Line)
        LineIndex = line.LineIndex
        LineType = line.LineType
        State = line.State
        IsOn = line.IsOn
        Description = line.Description
    End Sub
End Class
