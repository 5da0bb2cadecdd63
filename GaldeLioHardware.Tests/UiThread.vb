Imports System.Collections.Concurrent
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Runs the WinForms tests one after another on a single thread of their own, as Mono's WinForms
''' expects, and pumps its messages while they wait.
''' </summary>
Friend Module UiThread
    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private ReadOnly Worker As Thread = StartWorker()

    Private Function StartWorker() As Thread
        Dim runner As New Thread(Sub()
                                     For Each item In Work.GetConsumingEnumerable()
                                         item()
                                     Next
                                 End Sub) With {.IsBackground = True}
        runner.SetApartmentState(ApartmentState.STA)
        runner.Start()
        Return runner
    End Function

    Public Sub Run(test As Action)
        Dim failure As ExceptionDispatchInfo = Nothing
        Using done As New ManualResetEventSlim
            Work.Add(Sub()
                         Try
                             test()
                         Catch ex As Exception
                             failure = ExceptionDispatchInfo.Capture(ex)
                         Finally
                             done.Set()
                         End Try
                     End Sub)
            done.Wait()
        End Using
        failure?.Throw()
    End Sub

    ''' <summary>
    ''' Processes window messages until the condition holds, for at most ten seconds.
    ''' </summary>
    Public Function Pump(condition As Func(Of Boolean), Optional seconds As Double = 10) As Boolean
        Dim limit As Date = Date.UtcNow.AddSeconds(seconds)
        While Date.UtcNow < limit
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' Clicks the button with this text on the next window that shows one, such as a message box.
    ''' </summary>
    Public Sub ClickWhenShown(buttonText As String)
        Dim timer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each form In Application.OpenForms.Cast(Of Form).ToList
                                       Dim button = FindAll(form).OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = buttonText AndAlso b.Visible)
                                       If button IsNot Nothing AndAlso form.Modal Then
                                           timer.Stop()
                                           button.PerformClick()
                                           Return
                                       End If
                                   Next
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Lets go of a key on the control, as the keyboard would once the window has the focus (with
    ''' no window manager under Xvfb, no window is active to send keys to).
    ''' </summary>
    Public Sub ReleaseKey(control As Control, key As Keys)
        control.GetType().GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control, {New KeyEventArgs(key)})
    End Sub

    Public Function FindAll(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(FindAll(c)))
    End Function

    Public Function Find(Of T As Control)(parent As Control, name As String) As T
        Return DirectCast(parent.Controls.Find(name, True).Single, T)
    End Function
End Module
