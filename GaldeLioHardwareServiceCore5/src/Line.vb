Imports System.Runtime.Serialization

'Represents a lamp or switch in the radio studio
''' <summary>
''' Represents a lamp or switch in the radio studio
''' </summary>
''' <remarks></remarks>
<DataContract>
<DebuggerDisplay("Line {LineIndex} ON={IsOn}, {State}, Tag: {Tag}")>
Public NotInheritable Class Line
    ''' <summary>
    ''' Both states start Clear and both durations start at zero. PulseEnd starts at
    ''' Date.MinValue, so the first real date given to ChangePulseEnd is always accepted.
    ''' </summary>
    Public Sub New()
        State = HardwareLineStateEnum.Clear
        PreviousState = HardwareLineStateEnum.Clear
        FlashDuration = TimeSpan.Zero
        PulseDuration = TimeSpan.Zero
    End Sub

    Public Event LineStateChanged(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Serialized through the property; the backing field mIsOn carries no DataMember.
    ''' </summary>
    <DataMember>
    Public Property IsOn As Boolean
        Get
            Return mIsOn
        End Get
        Set(value As Boolean)
            If value <> mIsOn Then
                mIsOn = value
            End If
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("Line {0}, {1}", LineIndex, LineType)
    End Function

    ''' <summary>
    ''' Only change the pulse end if the new value is greater.
    ''' </summary>
    ''' <param name="newEnd"></param>
    ''' <returns>Returns True if a change was made, False if not.</returns>
    ''' <remarks></remarks>
    Public Function ChangePulseEnd(ByVal newEnd As Date) As Boolean
        Dim bChanged As Boolean = False
        ' Strictly greater, so a pulse end can only move later. An equal or earlier date
        ' leaves PulseEnd unchanged and returns False. Example: with PulseEnd at 10:00:05,
        ' 10:00:03 is ignored and 10:00:08 is kept.
        If newEnd > PulseEnd Then
            PulseEnd = newEnd
            bChanged = True
        End If
        Return bChanged
    End Function

    <DataMember>
    Public Property LineIndex As Integer

    <DataMember>
    Public Property LineType As HardwareLineTypeEnum

    <DataMember>
    Public Property Color As Integer

    <DataMember>
    Public Property Available As Boolean

    <DataMember>
    Public Property State As HardwareLineStateEnum

    <DataMember>
    Public Property PreviousState As HardwareLineStateEnum

    <DataMember>
    Public Property ActiveLow As Boolean

    <DataMember>
    Public Property LastChangeTimestamp As Date

    <DataMember>
    Public Property WasOn As Boolean

    <DataMember>
    Public Property FlashDuration As TimeSpan

    ''' <summary>
    ''' Tells us when the pulse will end, if one is active.
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember>
    Public Property PulseEnd As DateTime = Date.MinValue

    ''' <summary>
    ''' Controls how long a pulse will be.
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember>
    Public Property PulseDuration As TimeSpan

    <DataMember>
    Public Property Description As String

    ''' <summary>
    ''' Not serialized, so Tag stays on the service side and is Nothing in any deserialized
    ''' copy.
    ''' </summary>
    <IgnoreDataMember>
    Friend Property Tag As Object

    'PRIVATE STORAGE GOES HERE
    Private mIsOn As Boolean
End Class
