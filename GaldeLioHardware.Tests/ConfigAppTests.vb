' Drives the configuration app's main window and patch bay editor through controls found by name,
' against a TestService started with profile Profile1. Each test builds its window inside
' UiThread.Run and uses Pump to wait until the window has filled from the service before acting.
' Message boxes are answered with ClickWhenShown. Tests that save then check the result through a
' new connection or channel to the service, after the UI work has finished.
Imports System.Windows.Forms
Imports GaldeLio.Hardware5.HardwareConfig
Imports GaldeLio.HardwareServiceCore5
Imports Xunit

''' <summary>
''' The configuration app's main window and patch bay editor, driven as a user drives them,
''' against a service running profile Profile1, the app's profile.
''' </summary>
Public Class ConfigAppTests

    ''' <summary>
    ''' The network and DAQ devices give the tree more than one category; the DAQ device's category
    ''' is checked for exactly one device.
    ''' </summary>
    Private Shared Function Configuration() As XElement
        Return Devices(NetworkDevice(), DaqDevice())
    End Function

    ''' <summary>
    ''' Opens the main window and selects the network device once the service's devices are
    ''' listed. Closing the window disposes it.
    ''' </summary>
    Private Shared Function OpenAtNetworkDevice() As frmConfiguration
        Dim main As New frmConfiguration
        main.Show()
        Dim tree = Find(Of TreeView)(main, "tvwHardware")
        ' Device nodes sit three levels down (root, category, device) and are matched by the start
        ' of their text; it is a function so each poll searches the tree as it is at that moment.
        Dim deviceNode = Function() tree.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).FirstOrDefault(Function(n) n.Text.StartsWith("Network 300"))
        ' Waits because the tree only gains its devices once the app has them from the service.
        Assert.True(Pump(Function() deviceNode() IsNot Nothing))
        tree.SelectedNode = deviceNode()
        ' 24 rows are the network device's 16 inputs and 8 outputs, so this count shows the grid
        ' has switched to the selected device.
        Assert.True(Pump(Function() Find(Of DataGridView)(main, "grdMain").Rows.Count = 24))
        Return main
    End Function

    <Fact>
    Public Sub DevicesAreListedByCategoryAndTheSelectedOneShowsItsLinesSettingsAndLiveStates()
        Using service As New TestService(Configuration(), profile:="Profile1")
            UiThread.Run(Sub()
                             Dim main = OpenAtNetworkDevice()
                                 ' Categories are the children of the single root node.
                                 Dim categories = Find(Of TreeView)(main, "tvwHardware").Nodes(0).Nodes.Cast(Of TreeNode).ToList
                                 Assert.Contains(categories, Function(n) n.Text = "Advantech DAQNavi Devices" AndAlso n.Nodes.Count = 1)
                                 Assert.True(Find(Of Panel)(main, "pnlNetworkDevice").Visible)
                                 Assert.Equal(CStr(VndTcpPort), Find(Of TextBox)(main, "txtListenTCPPort").Text)
                                 Dim grid = Find(Of DataGridView)(main, "grdMain")
                                 Assert.Equal("Line 2", grid.Rows(1).Cells(4).Value)

                                 SendTcp(VndTcpPort, "LINE 2 ON" & vbCr)
                                 Assert.True(Pump(Function() grid.Rows(1).Cells(0).Style.BackColor = Drawing.Color.LimeGreen))
                                 main.Close()
                         End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub OkSavesTheEditsToTheServiceWhichRunsThem()
        Using service As New TestService(Configuration(), profile:="Profile1")
            UiThread.Run(Sub()
                             Dim main = OpenAtNetworkDevice()
                                 Find(Of TextBox)(main, "txtDeviceDesc").Text = "Studio"
                                 Find(Of TextBox)(main, "txtLineOnExpression").Text = "GO {0}"
                                 Dim grid = Find(Of DataGridView)(main, "grdMain")
                                 grid.CurrentCell = grid.Rows(1).Cells(1)
                                 MenuItem(main, "mnuAppendLineIndices").PerformClick()
                                 ClickWhenShown("Yes")
                                 ClickWhenShown("OK")
                                 Find(Of Button)(main, "cmdOK").PerformClick()
                                 main.Close()
                         End Sub)
            ' The window has closed by now, so this connection sees what OK saved to the service.
            Dim client As Connection = service.Connect()
            Assert.Equal("Studio", client.QueryHardware3().Devices.Single(Function(d) d.DeviceReference = 300).Description)
            client.SubscribeToMonitoring()
            Dim log As New EventLog(client)
            SendTcp(VndTcpPort, "GO 3" & vbCr)
            Assert.True(TestService.WaitFor(Function() log.Has(300, 3, True)))
        End Using
    End Sub

    <Fact>
    Public Sub ALineDescriptionTypedInItsCellIsKeptOnReturnAndNotOnEscape()
        Using service As New TestService(Configuration(), profile:="Profile1")
            UiThread.Run(Sub()
                             Dim main = OpenAtNetworkDevice()
                             Dim grid = Find(Of DataGridView)(main, "grdMain")
                             Dim editor = Find(Of TextBox)(main, "txtEdit")
                             ' Return is tried first and commits "Cue light"; Escape then types
                             ' "Other" and discards it, so after both passes the cell must still
                             ' read "Cue light".
                             For Each key In {Keys.Return, Keys.Escape}
                                 grid.CurrentCell = grid.Rows(1).Cells(4)
                                 grid.Focus()
                                 ' F2 opens the in-place text box over the cell, checked by its
                                 ' focus.
                                 ReleaseKey(grid, Keys.F2)
                                 Assert.True(editor.Focused)
                                 editor.Text = If(key = Keys.Return, "Cue light", "Other")
                                 ReleaseKey(editor, key)
                                 ' A condition that never holds lets queued window messages run
                                 ' before the asserts, without waiting for anything.
                                 Pump(Function() False, 1)
                                 Assert.False(editor.Visible)
                                 Assert.Equal("Cue light", grid.Rows(1).Cells(4).Value)
                             Next
                             ClickWhenShown("Yes")
                             ClickWhenShown("OK")
                             Find(Of Button)(main, "cmdOK").PerformClick()
                             main.Close()
                         End Sub)
            Dim device = service.Connect().QueryHardware3().Devices.Single(Function(d) d.DeviceReference = 300)
            Assert.Equal("Cue light", device.Lines(1).Description)
        End Using
    End Sub

    <Fact>
    Public Sub AnAddedDeviceTakesAFreeReferenceAndAnEmptyPortFieldIsApplied()
        ' The SendAEQ device already holds reference 801, so a newly added one has to take another
        ' reference.
        Using service As New TestService(Devices(NetworkDevice(), KMTronicLanBoard(), Device(HardwareDeviceTypeEnum.SendAEQ, 801)), profile:="Profile1")
            UiThread.Run(Sub()
                             Dim main = OpenAtNetworkDevice()
                             Dim tree = Find(Of TreeView)(main, "tvwHardware")
                             ' Device nodes are the second-level children whose Tag holds a
                             ' DeviceBase, which excludes any other nodes at that level.
                             Dim deviceNodes = Function() tree.Nodes(0).Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).Where(Function(n) TypeOf n.Tag Is DeviceBase).ToList
                             Dim kmtronic = deviceNodes().Single(Function(n) CType(n.Tag, DeviceBase).DeviceReference = 500)
                             tree.SelectedNode = kmtronic
                             ' The port field is left empty before the selection changes to the
                             ' new device.
                             Find(Of TextBox)(main, "txtKMUDPDestinationPort").Text = ""
                             MenuItem(main, "mnuAddSendAEQGPODevice").PerformClick()
                             ' Adding a device applies the pending edit to the selected board, and
                             ' the empty field becomes port 0.
                             Assert.Equal(0, CType(kmtronic.Tag, KMTronicDevice).LanUdpDestinationPort)
                             Dim senders = deviceNodes().Select(Function(n) CType(n.Tag, DeviceBase)).Where(Function(d) d.Type = HardwareDeviceTypeEnum.SendAEQ)
                             ' With 801 taken, the added sender gets 802.
                             Assert.Equal({801, 802}, senders.Select(Function(d) d.DeviceReference).OrderBy(Function(r) r))
                             ClickWhenShown("No")
                             main.Close()
                         End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' A menu item of the window, found by its name.
    ''' </summary>
    Private Shared Function MenuItem(main As Form, name As String) As ToolStripMenuItem
        ' VB exposes WithEvents controls as non-public properties, so the item is read by
        ' reflection; an unknown name makes GetProperty return Nothing and GetValue then throws.
        Return CType(main.GetType.GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(main), ToolStripMenuItem)
    End Function

    <Fact>
    Public Sub SettingsThatCannotWorkAreRefusedWithTheirMessages()
        Using service As New TestService(Configuration(), profile:="Profile1")
            UiThread.Run(Sub()
                             Dim main = OpenAtNetworkDevice()
                                 Dim ok = Find(Of Button)(main, "cmdOK")
                                 ClickWhenShown("No")
                                 Dim message = Find(Of Label)(main, "lblError")
                                 ' 70000 is above the largest port, 65535.
                                 Find(Of TextBox)(main, "txtListenTCPPort").Text = "70000"
                                 ok.PerformClick()
                                 Assert.Equal("The value entered for TCP listen port is not within the allowed range of 0-65535.", message.Text)
                                 ' The service's own listen port is refused even though it is in
                                 ' range.
                                 Find(Of TextBox)(main, "txtListenTCPPort").Text = CStr(Hardware.DefaultPort)
                                 ok.PerformClick()
                                 Assert.Equal($"TCP Port {Hardware.DefaultPort} is already in use by the Hardware Service.", message.Text)
                                 Find(Of TextBox)(main, "txtListenTCPPort").Text = CStr(VndTcpPort)
                                 ' An expression without {0} is refused.
                                 Find(Of TextBox)(main, "txtLineOnExpression").Text = "ON"
                                 ok.PerformClick()
                                 Assert.Equal("The Line on expression must contain the text {0} as the placeholder for the line number.", message.Text)
                                 main.Close()
                         End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub ThePatchBayEditorListsTheLinksAndClearsAndSavesThem()
        Using service As New TestService(Configuration(), PatchBay(Link(300, 1, 0, 9, PatchBayLink.DirectionEnum.OneWay), Link(300, 2, 0, 10, PatchBayLink.DirectionEnum.OneWay)), "Profile1")
            UiThread.Run(Sub()
                             Using editor As New frmPatchBay
                                 editor.Show()
                                 Dim links = Find(Of ListView)(editor, "lvwLinks")
                                 Assert.True(Pump(Function() links.Items.Count = 2))
                                 ' Column 3 shows the link direction as text.
                                 Assert.Equal("One Way", links.Items(0).SubItems(3).Text)
                                 ' The Yes answers the confirmation raised by Clear.
                                 ClickWhenShown("Yes")
                                 Find(Of Button)(editor, "cmdClear").PerformClick()
                                 Assert.Equal(0, links.Items.Count)
                                 Find(Of Button)(editor, "cmdOK").PerformClick()
                                 editor.Close()
                             End Using
                         End Sub)
            Dim bay As PatchBay = Nothing
            ' Reading the saved bay back through a channel shows that OK stored the cleared, empty
            ' list.
            service.OpenChannel().GetPatchBayConfiguration(bay)
            Assert.Empty(bay.Links)
        End Using
    End Sub
End Class
