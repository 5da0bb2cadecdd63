''' <summary>
''' Usage metrics. The analytics service behind them cannot be reached from here, so each event is
''' recorded in this process and nothing is sent.
''' </summary>
Public Class Metrics

    ''' <summary>
    ''' Shared by every Metrics instance and every ObjectWatcher, so all entries land in one list;
    ''' Record takes a lock on it for each add because entries can arrive from several threads.
    ''' </summary>
    Private Shared ReadOnly _recorded As New List(Of String)
    ''' <summary>
    ''' Shared, so a SetUserId call applies to every entry recorded after it, whichever instance or
    ''' watcher records it.
    ''' </summary>
    Private Shared _userId As String = ""
    Private _applicationName As String = ""

    Public Sub New()
    End Sub

    Public Sub InitializeApplication(windowsAppSecret As String, otherAppSecret As String, applicationName As String)
        _applicationName = applicationName
        Record(applicationName, "Started", Nothing, Nothing)
    End Sub

    Public Shared Sub SetUserId(userId As String)
        _userId = userId
    End Sub

    Public Sub TrackEvent(name As String)
        Record(_applicationName, name, Nothing, Nothing)
    End Sub

    Private Shared Sub Record(source As String, name As String, properties As Dictionary(Of String, String), measures As Dictionary(Of String, Double))
        ' An entry is a UTC round-trip timestamp, the user id, the source and the event name, then
        ' one key=value pair per property and measure; with no user id set, two spaces separate
        ' the timestamp and the source.
        Dim entry As New Text.StringBuilder($"{Date.UtcNow:o} {_userId} {source} {name}")
        If properties IsNot Nothing Then
            For Each p In properties
                entry.Append($" {p.Key}={p.Value}")
            Next
        End If
        If measures IsNot Nothing Then
            For Each m In measures
                ' The invariant culture keeps the decimal point fixed, so a measure of 1.5 is
                ' written "1.5" on every machine rather than "1,5".
                entry.Append($" {m.Key}={m.Value.ToString(Globalization.CultureInfo.InvariantCulture)}")
            Next
        End If
        SyncLock _recorded
            _recorded.Add(entry.ToString)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Tracks the events of one object and raises Timer at a fixed interval so its owner can report
    ''' periodic statistics.
    ''' </summary>
    Public Class ObjectWatcher
        Implements IDisposable

        Public Class TimerElapsedEventArgs
            Inherits EventArgs
            Public Property SignalTime As Date
        End Class

        Public Event Timer(sender As ObjectWatcher, e As TimerElapsedEventArgs)

        Private ReadOnly _name As String
        Private ReadOnly _timer As Timers.Timer

        Public Sub New(name As String, interval As TimeSpan)
            _name = name
            ' AutoReset makes the timer fire again at each interval rather than once; a 30-second
            ' interval becomes 30000 milliseconds.
            _timer = New Timers.Timer(interval.TotalMilliseconds) With {.AutoReset = True}
            ' Elapsed is raised on a thread-pool thread, so Timer handlers run off the thread that
            ' created the watcher.
            AddHandler _timer.Elapsed, Sub(s, e) RaiseEvent Timer(Me, New TimerElapsedEventArgs With {.SignalTime = e.SignalTime})
            _timer.Start()
        End Sub

        Public Sub TrackEvent(name As String, properties As Dictionary(Of String, String), measures As Dictionary(Of String, Double))
            ' Entries from a watcher carry its name as their source, not the application name.
            Record(_name, name, properties, measures)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _timer.Dispose()
        End Sub
    End Class
End Class
