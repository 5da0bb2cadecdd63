Imports System.Threading
Imports GaldeLio.HardwareServiceCore5
Imports Mono.Unix
Imports Mono.Unix.Native

''' <summary>
''' Runs the hardware service in a console: starts it with the profile named on the command line
''' (Profile1 by default) and stops it on Ctrl+C, end of input or SIGTERM.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        ' The profile is the first argument not starting with "/", so switches are skipped:
        ' arguments {"/debug", "Lab"} give "Lab", and none give "Profile1".
        Dim profileName As String = If(args.FirstOrDefault(Function(a) Not a.StartsWith("/")), "Profile1")
        Dim server As New HardwareServer
        If Not server.StartServer(profileName) Then
            Console.Error.WriteLine($"The service could not start with profile '{profileName}'.")
            Return 1
        End If
        Console.WriteLine($"{Hardware.HardwareServiceName} is running with profile '{profileName}'. Press Ctrl+C to stop.")

        Dim stopRequested As New ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               ' Cancelling keeps the process alive so that
                                               ' StopServer still runs below instead of the process
                                               ' ending at once.
                                               e.Cancel = True
                                               stopRequested.Set()
                                           End Sub
        Dim inputWatcher As New Thread(Sub()
                                           ' ReadLine returns Nothing only at end of input, so
                                           ' every line typed before that is read and ignored.
                                           While Console.In.ReadLine() IsNot Nothing
                                           End While
                                           stopRequested.Set()
                                       End Sub) With {.IsBackground = True}
        inputWatcher.Start()
        Dim signalWatcher As New Thread(Sub()
                                            UnixSignal.WaitAny({New UnixSignal(Signum.SIGTERM)})
                                            stopRequested.Set()
                                        End Sub) With {.IsBackground = True}
        signalWatcher.Start()

        ' Any of the three sources may set the event, and more than one may; a ManualResetEvent
        ' stays set, so extra signals do no harm.
        stopRequested.WaitOne()
        ' The exit code is 0 only when the server stops cleanly.
        Return If(server.StopServer(), 0, 1)
    End Function
End Module
