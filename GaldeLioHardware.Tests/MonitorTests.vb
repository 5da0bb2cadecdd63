Imports System.Windows.Forms
Imports GaldeLio.Hardware5.ServiceMonitor
Imports GaldeLio.HardwareServiceCore5
Imports Xunit

''' <summary>
''' The service monitor's windows, driven as a user drives them.
''' </summary>
Public Class MonitorTests

    <Fact>
    Public Sub TheMainWindowSaysWhetherTheServiceIsThere()
        ' No TestService exists in this block, so the main window must report the service as
        ' absent.
        UiThread.Run(Sub()
                         Using main As New frmMain
                             main.Show()
                             Assert.Contains("is not running", Find(Of Label)(main, "lblStatus").Text)
                             main.Close()
                         End Using
                     End Sub)
        Using service As New TestService(Devices(NetworkDevice()))
            UiThread.Run(Sub()
                             Using main As New frmMain
                                 main.Show()
                                 ' With a service running, the window connects by itself when
                                 ' shown.
                                 Assert.StartsWith("Connected", Find(Of Label)(main, "lblStatus").Text)
                                 ' A separate connection registered as "check" reads the admin
                                 ' state; the window's own registration carries a reference ending
                                 ' in " - Service Monitor".
                                 Dim state = service.Connect("check").AdminQueryStateObject(TestService.AdminPassword)
                                 Assert.Contains(state.Clients, Function(c) c.TheirConnectionReference.EndsWith(" - Service Monitor"))
                                 main.Close()
                             End Using
                         End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub TheServiceLogShowsTheServiceAndEachClientAndRefreshes()
        Using service As New TestService(Devices(NetworkDevice()))
            ' The connections window is handed this existing connection instead of opening its
            ' own, so it is the only registered client when first shown.
            Dim monitor As Connection = service.Connect("vm - Service Monitor")
            UiThread.Run(Sub()
                             Using log As New frmConnections With {.HardwareConnection = monitor}
                                 log.Show()
                                 Dim tree = Find(Of TreeView)(log, "tvwMain")
                                 ' The tree is checked through Pump rather than once, so the root
                                 ' node need not exist yet when Show returns.
                                 Assert.True(Pump(Function() tree.Nodes.Count = 1))
                                 Dim root As TreeNode = tree.Nodes(0)
                                 Assert.Equal({"Service", "Connections (1)"}, root.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                                 ' The version label must equal the service assembly's version.
                                 Assert.Equal(GetType(HardwareServer).Assembly.GetName.Version.ToString, Find(Of Label)(log, "lblServerVersion").Text)
                                 Assert.NotEqual(0, Find(Of ListView)(log, "lvwEvents").Items.Count)

                                 ' A client registered after the window loaded appears only once
                                 ' Refresh is clicked, which raises the count to two.
                                 service.Connect("config app")
                                 Find(Of Button)(log, "cmdRefresh").PerformClick()
                                 Dim clients As TreeNode = tree.Nodes(0).Nodes(1)
                                 Assert.Equal("Connections (2)", clients.Text)
                                 Dim configApp As TreeNode = clients.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "config app")
                                 tree.SelectedNode = configApp
                                 ' Setting SelectedNode does not raise NodeMouseClick, so the
                                 ' private handler is invoked by reflection with a synthetic left
                                 ' click on the node, which fills the client detail labels.
                                 log.GetType.GetMethod("tvwMain_NodeMouseClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(log, {tree, New TreeNodeMouseClickEventArgs(configApp, MouseButtons.Left, 1, 0, 0)})
                                 Assert.Equal("config app", Find(Of Label)(log, "lblClientReference").Text)
                                 ' The location is expected to begin with the first address DNS
                                 ' gives for this computer's name.
                                 Assert.StartsWith(Net.Dns.GetHostEntry(My.Computer.Name).AddressList(0).ToString, Find(Of Label)(log, "lblClientLocation").Text)
                                 log.Close()
                             End Using
                         End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub TheGeneralHelpersKeepTheirRules()
        ' Under the Numbers rule a full stop is rejected, and the key comes back as 0.
        Assert.Equal(0, General("LimitKeys", Asc("."), GaldeLio.Hardware5.ServiceMonitor.CheckStringTypeEnum.Numbers))
        ' With both flags False, a percent sign passes through unescaped.
        Assert.Equal("50%", General("EscapeSqlText", "50%", False, False))

        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE the expected text still uses slashes and day-month-year order, so the fixed
        ' format ignores the thread culture; Finally restores the culture for later code on this
        ' thread.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("15/12/2026 10:20:30", General("ToFixedFormat", New Date(2026, 12, 15, 10, 20, 30), GaldeLio.Hardware5.ServiceMonitor.DateFormatEnum.dfDDMMYYYYHHMMSS))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try

        ' Needs a sleep executable on the path; the process exits after 0.2 seconds.
        Using cancel As New Threading.CancellationTokenSource, sleeper As Process = Process.Start("sleep", "0.2")
            Dim exited As Task = General("WaitForExitAsync", sleeper, cancel.Token)
            ' The task must finish within 5 seconds; the token is cancelled only afterwards, so
            ' completion comes from the exit and not from cancellation.
            Assert.True(exited.Wait(5000))
            cancel.Cancel()
        End Using
    End Sub

    ''' <summary>
    ''' Calls a function of the monitor's ModGeneral module, which is not public.
    ''' </summary>
    Private Shared Function General(name As String, ParamArray args() As Object) As Object
        ' The module is found by its full name in the monitor assembly; GetMethod by name alone
        ' throws AmbiguousMatchException if the function has overloads, and Invoke gets Nothing as
        ' its target because module members are shared.
        Dim moduleType As Type = GetType(frmMain).Assembly.GetType("GaldeLio.Hardware5.ServiceMonitor.ModGeneral")
        Return moduleType.GetMethod(name, Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, args)
    End Function
End Class
