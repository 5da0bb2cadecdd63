Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceProcess
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5

Partial Public Class frmConfiguration
    Inherits Form

#Region "Tree helper routines"

    ''' <summary>
    ''' Returns the configuration entry behind the selected tree node, or Nothing when no node is
    ''' selected or no case below matches.
    ''' </summary>
    Private Function GetConfigDevice() As DeviceBase

        Dim lCurrentDevice As DeviceBase = Nothing

        If Not tvwHardware.SelectedNode Is Nothing Then

            Dim lDevice As DeviceBase = TryCast(tvwHardware.SelectedNode.Tag, DeviceBase)

            ' Where compares by reference, so only the exact instance tagged on the selected node
            ' can match, not an equal copy loaded separately. A type with no case below, such as
            ' ReceiveAEQ, makes the function return Nothing.
            For Each lCurrentConfigdevice As DeviceBase In mCurrentConfig.Devices.Where(Function(d) d Is lDevice)

                ' Each CType below throws InvalidCastException if a device's Type does not agree
                ' with its runtime class, so Type and class must always be kept in step.
                Select Case lDevice.Type
                    Case HardwareDeviceTypeEnum.DAQNavi
                        Dim lConfigDevice As DAQNaviDevice = CType(lCurrentConfigdevice, DAQNaviDevice)

                        If lConfigDevice.DeviceHandle = lDevice.DeviceHandle Then   'Device May have changed

                            lCurrentDevice = lCurrentConfigdevice

                            Exit For

                        End If

                    Case HardwareDeviceTypeEnum.BMCM_PIO
                        Dim lConfigDevice As BmcmUsbPioDevice = CType(lCurrentConfigdevice, BmcmUsbPioDevice)

                        If lConfigDevice.DeviceHandle = lDevice.DeviceHandle Then   'Device May have changed

                            lCurrentDevice = lCurrentConfigdevice

                            Exit For

                        End If

                    Case HardwareDeviceTypeEnum.Joystick
                        Dim lConfigDevice As JoystickDevice = CType(lCurrentConfigdevice, JoystickDevice)

                        If lConfigDevice.DeviceHandle = lDevice.DeviceHandle Then   'Device May have changed

                            lCurrentDevice = lCurrentConfigdevice

                            Exit For

                        End If

                    Case HardwareDeviceTypeEnum.RS232
                        Dim lConfigDevice As RS232Device = CType(lCurrentConfigdevice, RS232Device)

                        ' Serial devices are matched on PortName rather than DeviceHandle.
                        If lConfigDevice.PortName = CType(lDevice, RS232Device).PortName Then

                            lCurrentDevice = lCurrentConfigdevice

                            Exit For

                        End If

                    Case HardwareDeviceTypeEnum.Network
                        Dim lConfigDevice As VirtualNetworkDevice = CType(lCurrentConfigdevice, VirtualNetworkDevice)

                        If lConfigDevice.DeviceHandle = lDevice.DeviceHandle Then

                            lCurrentDevice = lCurrentConfigdevice

                            Exit For

                        End If

                    Case HardwareDeviceTypeEnum.KMTronic
                        Dim lConfigDevice As KMTronicDevice = CType(lCurrentConfigdevice, KMTronicDevice)

                        If lConfigDevice.DeviceHandle = lDevice.DeviceHandle Then

                            lCurrentDevice = lCurrentConfigdevice

                            Exit For

                        End If
                    Case HardwareDeviceTypeEnum.SendAEQ
                        Dim lConfigDevice As SendAEQVirtualGPI = CType(lCurrentConfigdevice, SendAEQVirtualGPI)

                        ' SendAEQ devices are matched on IPAddress rather than DeviceHandle.
                        If lConfigDevice.IPAddress = CType(lDevice, SendAEQVirtualGPI).IPAddress Then

                            lCurrentDevice = lCurrentConfigdevice

                            Exit For

                        End If

                    Case HardwareDeviceTypeEnum.XKeys
                        Dim lConfigDevice As XKeysDevice = CType(lCurrentConfigdevice, XKeysDevice)

                        If lConfigDevice.DeviceHandle = lDevice.DeviceHandle Then   'Device May have changed

                            lCurrentDevice = lCurrentConfigdevice

                            Exit For

                        End If

                End Select

            Next

        End If

        Return lCurrentDevice

    End Function
#End Region

#Region "Network Device Management"

    Private Sub fraLines_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles fraConfig.Resize

        ' The label is centred vertically; with a frame height of 200 and a label height of 20,
        ' Top becomes 90. The Double result of / is rounded to whole pixels on assignment.
        Me.lblNoDeviceSelected.Top = ((Me.fraConfig.Height - Me.lblNoDeviceSelected.Height) / 2)

    End Sub

    ''' <summary>
    ''' This runs on HandleCreated, so the message is sent again whenever Windows Forms recreates
    ''' the tree's handle and its earlier native settings are lost.
    ''' </summary>
    Private Sub tvwHardware_HandleCreated(sender As Object, e As EventArgs) Handles tvwHardware.HandleCreated

        NativeMethods.SendMessage(Me.tvwHardware.Handle.ToInt32, 4396, 4, 4)

    End Sub

    Private Sub txtUDPPort_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtListenUDPPort.GotFocus

        ' SelectAll is deferred until focus handling finishes. Otherwise the mouse click that gave
        ' focus would place the caret and clear the selection.
        BeginInvoke(New Action(Sub() txtListenUDPPort.SelectAll()))

    End Sub

    Private Sub txtTCPPort_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtListenTCPPort.GotFocus

        BeginInvoke(New Action(Sub() txtListenTCPPort.SelectAll()))

    End Sub

    ''' <summary>
    ''' Each address and port field, and its label, is enabled only while the matching checkbox is
    ''' ticked. Keep Connected follows Connect TCP.
    ''' </summary>
    Private Sub EnableNetworkDeviceControls()

        txtListenTCPPort.Enabled = chkListenTCPEnabled.Checked
        txtListenUDPPort.Enabled = chkListenUDPEnabled.Checked

        txtConnectTCPIPAddress.Enabled = chkConnectTCP.Checked
        txtConnectTCPPort.Enabled = chkConnectTCP.Checked
        lblConnectTcpPort.Enabled = chkConnectTCP.Checked
        chkKeepConnected.Enabled = chkConnectTCP.Checked

        txtConnectUDPIPAddress.Enabled = chkSendUDP.Checked
        lblSendUdpPort.Enabled = chkSendUDP.Checked
        txtConnectUDPPort.Enabled = chkSendUDP.Checked

    End Sub

    Private Sub optListen_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)

        Call EnableNetworkDeviceControls()

        BeenEdited = True

    End Sub

    Private Sub optConnect_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)

        EnableNetworkDeviceControls()

        BeenEdited = True

    End Sub

    Private Sub tvwHardware_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles tvwHardware.MouseDown

        If e.Button = MouseButtons.Right Then

            ' The category roots are looked up by key under the first top-level node, so those
            ' keys must match the names given when the tree is built.
            Dim lNetworkNode As TreeNode = tvwHardware.Nodes(0).Nodes("NetworkRoot")
            Dim lSerialNode As TreeNode = tvwHardware.Nodes(0).Nodes("SerialRoot")
            Dim lKMTronicNode As TreeNode = tvwHardware.Nodes(0).Nodes("KMTronicRoot")
            Dim lAeqGpoNode As TreeNode = tvwHardware.Nodes(0).Nodes("AeqGpoRoot")
            Dim lAeqGpiNode As TreeNode = tvwHardware.Nodes(0).Nodes("AeqGpiRoot")

            Dim lHitTest As TreeViewHitTestInfo = tvwHardware.HitTest(e.Location)

            ' A click on empty space shows no menu.
            If lHitTest.Node Is Nothing Then Exit Sub

            If lHitTest.Node Is lNetworkNode Then
                mnuAddNetworkDevice.Visible = True
                mnuAddNetworkDevice.Enabled = True
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                ' On a category root, Remove is disabled and only that category's add item is
                ' visible. On its direct children, every add item is hidden and Remove is enabled.
                mnuRemoveDevice.Enabled = False
                cmsSeparator.Visible = True

                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))

            ElseIf lHitTest.Node.Parent Is lNetworkNode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = True
                cmsSeparator.Visible = False
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))

            ElseIf lHitTest.Node Is lSerialNode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = True
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = False
                cmsSeparator.Visible = True
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))

            ElseIf lHitTest.Node.Parent Is lSerialNode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = True
                cmsSeparator.Visible = False
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))

            ElseIf lHitTest.Node Is lKMTronicNode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = True
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = False
                cmsSeparator.Visible = True
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))

            ElseIf lHitTest.Node.Parent Is lKMTronicNode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = True
                cmsSeparator.Visible = False
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))

            ElseIf lHitTest.Node Is lAeqGpoNode Then

                ' The AeqGpoRoot node offers the Receive item, whose handler creates a
                ' ReceiveAEQVirtualGPO under AeqGpoRoot. Keep this pairing in step with the add
                ' handlers.
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = True
                mnuRemoveDevice.Enabled = False
                cmsSeparator.Visible = True
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))

            ElseIf lHitTest.Node Is lAeqGpiNode Then

                ' The AeqGpiRoot node offers the Send item, whose handler creates a
                ' SendAEQVirtualGPI under AeqGpiRoot.
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = True
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = False
                cmsSeparator.Visible = True
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))

            ElseIf lHitTest.Node.Parent Is lAeqGpoNode Then

                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = True
                cmsSeparator.Visible = False
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))

            ElseIf lHitTest.Node.Parent Is lAeqGpiNode Then

                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = True
                cmsSeparator.Visible = False
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))

            Else
                Dim lCurrentDevice As DeviceBase = TryCast(lHitTest.Node.Tag, DeviceBase)     'Get the actual instance of the selected device

                If Not lCurrentDevice Is Nothing Then

                    ' Only devices marked Removable get the delete menu. Nodes that are not a
                    ' category root or its direct child, with no removable device tag, get no menu
                    ' at all.
                    If lCurrentDevice.Availability = AvailabilityEnum.Removable Then

                        ' Pending edits on the currently shown device are applied before the
                        ' selection moves. If that returns False, no menu appears and the
                        ' selection stays where it was.
                        If ApplyChangesToCurrent() Then

                            ' The delete handler reads the target node from this Tag, so it must
                            ' be set before the menu is shown.
                            cmsDeleteDevice.Tag = lHitTest.Node

                            ' The node is selected first so the panel shows the device the menu
                            ' will act on.
                            tvwHardware.SelectedNode = lHitTest.Node

                            cmsDeleteDevice.Show(tvwHardware.PointToScreen(e.Location))

                        End If

                    End If

                End If

            End If

        End If

    End Sub

#End Region

#Region "AEQ GPIO Devices"
    Private Sub mnuAddAEQGPIDevice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddReceiveAEQGPIDevice.Click

        Dim lNewDevice As DeviceBase = New ReceiveAEQVirtualGPO

        'Set up NewDevice with default data
        lNewDevice.Availability = AvailabilityEnum.Available
        Dim lExistingReceiveAEQVirtualGPOs As IEnumerable(Of DeviceBase) = mCurrentConfig.Devices.Where(Function(d) Not d Is Nothing AndAlso d.Type = HardwareDeviceTypeEnum.ReceiveAEQ)
        ' At most one ReceiveAEQ device may exist. The check runs before anything is added, so a
        ' rejected add leaves the configuration and the tree untouched.
        If Not lExistingReceiveAEQVirtualGPOs Is Nothing AndAlso lExistingReceiveAEQVirtualGPOs.Count > 0 Then
            MsgBox("You can only have one Receive From AEQ Virtual GPI Device.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Exit Sub
        End If
        ' The single ReceiveAEQ device always gets reference 900.
        lNewDevice.DeviceReference = DeviceBase.DeviceBaseIndexAeqGpi
        lNewDevice.Modified = True

        'Add new device to global device collection
        mCurrentConfig.Devices.Add(lNewDevice)

        'Add new device into treeview
        Dim lAeqGpoNode As TreeNode = tvwHardware.Nodes(0).Nodes("AeqGpoRoot")
        Dim lNewNode As TreeNode = lAeqGpoNode.Nodes.Add("", lNewDevice.Description, Icon_AeqGpo, Icon_AeqGpo)
        lNewNode.Tag = lNewDevice

        lAeqGpoNode.Expand()

        tvwHardware.SelectedNode = lNewNode

        ' Setting SelectedNode normally raises AfterSelect as well, so the handler can run twice
        ' for one add and must tolerate that.
        tvwHardware_AfterSelect(tvwHardware, New TreeViewEventArgs(lNewNode))

        BeenEdited = True

    End Sub

    Private Sub mnuAddAEQGPODevice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddSendAEQGPODevice.Click

        Dim lNewDevice As DeviceBase = New SendAEQVirtualGPI

        'Set up NewDevice with default data
        lNewDevice.Availability = AvailabilityEnum.Available

        Dim lExistingSendAEQVirtualGPIs As IEnumerable(Of DeviceBase) = mCurrentConfig.Devices.Where(Function(d) Not d Is Nothing AndAlso d.Type = HardwareDeviceTypeEnum.SendAEQ)
        ' The reference is one more than the highest SendAEQ reference, or 800 for the first. For
        ' example, with 800 and 801 existing it becomes 802, and with only 801 left it becomes 802.
        lNewDevice.DeviceReference = If(lExistingSendAEQVirtualGPIs.Any, lExistingSendAEQVirtualGPIs.Max(Function(d) d.DeviceReference) + 1, DeviceBase.DeviceBaseIndexAeqGpo)
        lNewDevice.Modified = True

        'Add new device to global device collection
        mCurrentConfig.Devices.Add(lNewDevice)

        'Add new device into treeview
        Dim lAeqGpiNode As TreeNode = tvwHardware.Nodes(0).Nodes("AeqGpiRoot")
        Dim lNewNode As TreeNode = lAeqGpiNode.Nodes.Add("", lNewDevice.Description, Icon_AeqGpi, Icon_AeqGpi)
        lNewNode.Tag = lNewDevice

        lAeqGpiNode.Expand()

        tvwHardware.SelectedNode = lNewNode

        tvwHardware_AfterSelect(tvwHardware, New TreeViewEventArgs(lNewNode))

        BeenEdited = True

    End Sub
#End Region

    Private Sub mnuAddNetworkDevice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddNetworkDevice.Click

        Dim lNewDevice As DeviceBase
        Dim lNewNetworkDevice As VirtualNetworkDevice
        Dim lDescription As String = "Virtual Network Device "

        lNewDevice = New VirtualNetworkDevice

        'Set up NewDevice with default data
        lNewDevice.Availability = AvailabilityEnum.Available

        Dim lExistingVirtualNetworkDevices As IEnumerable(Of DeviceBase) = mCurrentConfig.Devices.Where(Function(d) Not d Is Nothing AndAlso d.Type = HardwareDeviceTypeEnum.Network)

        'We must loop through all devices as a device handles cannot be reused. A device handle can never again be used even if the device has been deleted.
        'This is so we can always be sure that an 'old' device command message will not be sent to the correct device if the device
        'has the same handle as another device. The device manager object keeps track of all handles used in the past including those for removed and disabled devices.
        Dim lBiggestDeviceHandle As Long = 0
        ' Only Network devices are scanned, so handles are unique within this type only. The first
        ' device gets 1; with handles 1, 2 and 5 the new one gets 6.
        For Each lDevice As DeviceBase In mCurrentConfig.Devices.Where(Function(d) d.Type = HardwareDeviceTypeEnum.Network)
            If lDevice.DeviceHandle > lBiggestDeviceHandle Then
                lBiggestDeviceHandle = lDevice.DeviceHandle
            End If
        Next
        lNewDevice.DeviceHandle = lBiggestDeviceHandle + CLng(1)   'New device gets unique handle One more than the largest handle used so far

        'The actual VirtualNetworkDevice received NW messages. One is TCP -other is UDP
        'Both connect to common UDP and TCP ports as 1 device. Find the each of the next available port and increase by
        'one so each port is unique - we do this by found the highest used value and increasing it by one
        Dim lNextListenTCPPort As Integer = 9999
        Dim lNextListenUDPPort As Integer = 19999

        'We keep track of the unique dev refs - create some hardcoded start points so it's easy to spot when we get it wrong!!!!
        'Unique devrefs are also used for messaging so we have to take into account the app version and match the messages types
        'Sup to 5.0: CR devrefs were from 300 to 399. Must take the vb6 project in to account so as not to clash with it here...
        Dim lLastDevice As Integer = 299    'need some where to store LastDevice< this number will be then decremented by 100 to the highest messaging range

        ' My requirement here is to find unique device reference number to add with new device.
        For Each lDevice As DeviceBase In mCurrentConfig.Devices

            If lDevice.Type = HardwareDeviceTypeEnum.Network Then

                ' References continue from the highest existing one rather than filling gaps. The
                ' first network device gets 300, and after 300 to 304 the next gets 305.
                If lDevice.DeviceReference > lLastDevice Then
                    lLastDevice = lDevice.DeviceReference
                End If

                ' This narrowing assignment succeeds only because every Network-typed device is a
                ' VirtualNetworkDevice; any other class fails at runtime.
                Dim lNetworkDevice As VirtualNetworkDevice = lDevice
                ' Only enabled listen ports count toward the maximum. The new TCP port is the
                ' highest such port, or 9999 when there is none, plus one: no devices gives 10000,
                ' and 10000 and 10003 give 10004.
                If lNetworkDevice.TcpListenEnabled AndAlso lNetworkDevice.TcpListenPort > lNextListenTCPPort Then 'Only Network devices can have a UDP or TCP port
                    lNextListenTCPPort = lNetworkDevice.TcpListenPort
                End If
                If lNetworkDevice.UdpListenEnabled AndAlso lNetworkDevice.UdpListenPort > lNextListenUDPPort Then
                    lNextListenUDPPort = lNetworkDevice.UdpListenPort
                End If

            End If
        Next

        ' This is the same instance as lNewDevice, typed so the network-only properties can be
        ' set.
        lNewNetworkDevice = lNewDevice

        lNewNetworkDevice.TcpListenEnabled = True
        lNewNetworkDevice.TcpListenPort = lNextListenTCPPort + 1

        'Take the app version number of the cr project into acccount
        lNewDevice.DeviceReference = lLastDevice + CInt(1)

        ' The number shown is the reference minus 300, plus one: reference 300 gives "Virtual
        ' Network Device 1" and 304 gives 5.
        lDescription = lDescription & (lNewDevice.DeviceReference - 300 + 1)
        lNewDevice.Description = lDescription

        lNewDevice.Modified = True

        'Add new device to global device collection
        mCurrentConfig.Devices.Add(lNewDevice)

        'Add new device into treeview
        Dim lNetworkNode As TreeNode = tvwHardware.Nodes(0).Nodes("NetworkRoot")
        Dim lNewNode As TreeNode = lNetworkNode.Nodes.Add("", lNewDevice.Description, Icon_Network, Icon_Network)
        lNewNode.Tag = lNewDevice

        lNetworkNode.Expand()

        tvwHardware.SelectedNode = lNewNode

        Call tvwHardware_AfterSelect(tvwHardware, New TreeViewEventArgs(lNewNode))

        BeenEdited = True

    End Sub

    Private Sub mnuAddRS232Device_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddRS232Device.Click

        Dim lNewDevice As DeviceBase
        Dim lNewSerialDevice As RS232Device
        Dim lDescription As String = "Serial Port Device "

        lNewDevice = New RS232Device

        'Set up NewDevice with default data
        lNewDevice.Availability = AvailabilityEnum.Available

        Dim lExistingRS232Devices As IEnumerable(Of DeviceBase) = mCurrentConfig.Devices.Where(Function(d) Not d Is Nothing AndAlso d.Type = HardwareDeviceTypeEnum.RS232)

        Dim lBiggestRS232DeviceHandle As Long = 0
        For Each lDevice As DeviceBase In mCurrentConfig.Devices.Where(Function(d) d.Type = HardwareDeviceTypeEnum.RS232)
            If lDevice.DeviceHandle > lBiggestRS232DeviceHandle Then
                lBiggestRS232DeviceHandle = lDevice.DeviceHandle
            End If
        Next
        ' Serial handles are scanned among RS232 devices only. The first gets 1, and each later
        ' one gets the current maximum plus one.
        lNewDevice.DeviceHandle = lBiggestRS232DeviceHandle + 1 'New device gets unique handle

        'We want to keep track of unique devrefs - create some hardcoded start points so its easy to spot when we get it wrong!!!!
        'Unique devrefs messaging so we have to take into account the app version and match the messages types
        'This messaging takes precidence

        Dim lLastDevice As Integer = 399    'need some where to store LastDevice< this number will be then decremented by 100 to the highest messaging range

        ' The serial reference base is 399, so the first serial device gets 400. Null entries are
        ' skipped here.
        For Each lDevice As DeviceBase In mCurrentConfig.Devices.Where(Function(device) Not device Is Nothing AndAlso device.Type = HardwareDeviceTypeEnum.RS232)

            If lDevice.DeviceReference > lLastDevice Then lLastDevice = lDevice.DeviceReference

            lNewSerialDevice = lDevice

        Next

        'If serial port devices can be network devices (Serial->TCP->Serial) then the Serial Port device also needs to
        'know its next lsten and UDP port? Where do the virtual networrk device control object and the Serial port device
        'control object differ that they need different port numbers. If the G.USB II or Velocity Serial->TCP->Serial device
        'can be seen and use by either then at device handle level they must be seen as one and the same???

        lNewSerialDevice = lNewDevice

        'Take the app version number of the cr project into acccount
        lNewDevice.DeviceReference = lLastDevice + 1

        ' & binds more loosely than + and -, so the arithmetic completes first: reference 400
        ' gives "Serial Port Device 1".
        lDescription = lDescription & lNewDevice.DeviceReference - 400 + 1
        lNewDevice.Description = lDescription

        lNewDevice.Modified = True

        'Add new device to global device collection
        mCurrentConfig.Devices.Add(lNewDevice)

        'Add new device into treeview
        Dim lSerialNode As TreeNode = tvwHardware.Nodes(0).Nodes("SerialRoot")
        Dim lNewNode As TreeNode = lSerialNode.Nodes.Add("", lNewDevice.Description, 4, 4)
        lNewNode.Tag = lNewDevice

        lSerialNode.Expand()

        tvwHardware.SelectedNode = lNewNode

        Call tvwHardware_AfterSelect(tvwHardware, New TreeViewEventArgs(lNewNode))

        BeenEdited = True

    End Sub

    Private Sub mnuAddKMTronicDevice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddKMTronicDevice.Click

        Dim lNewDevice As DeviceBase
        Dim lNewKMTronicDevice As KMTronicDevice
        Dim lDescription As String = "KMTronic Relay Device "

        lNewDevice = New KMTronicDevice

        'Set up NewDevice with default data
        lNewDevice.Availability = AvailabilityEnum.Available

        Dim lExistingKMTronicDevices As IEnumerable(Of DeviceBase) = mCurrentConfig.Devices.Where(Function(d) Not d Is Nothing AndAlso d.Type = HardwareDeviceTypeEnum.KMTronic)

        Dim lBiggestKMTronicDeviceHandle As Long = 0
        For Each lDevice As DeviceBase In mCurrentConfig.Devices.Where(Function(d) d.Type = HardwareDeviceTypeEnum.KMTronic)
            If lDevice.DeviceHandle > lBiggestKMTronicDeviceHandle Then
                lBiggestKMTronicDeviceHandle = lDevice.DeviceHandle
            End If
        Next
        ' KMTronic handles are unique only among KMTronic devices. The first gets 1.
        lNewDevice.DeviceHandle = lBiggestKMTronicDeviceHandle + 1 'New device gets unique handle

        'We want to keep track of unique dev refs - create some hardcoded start points so its easy to spot when we get it wrong!!!!
        'Unique device refs are also used for messaging so we have to take into account the app version and match the messages types
        Dim lLastDevice As Integer = 499    'need some where to store LastDevice< this number will be then decremented by 100 to the highest messaging range

        ' The KMTronic reference base is 499, so the first relay gets 500 and later ones continue
        ' from the highest existing reference.
        For Each lDevice As DeviceBase In mCurrentConfig.Devices.Where(Function(device) Not device Is Nothing AndAlso device.Type = HardwareDeviceTypeEnum.KMTronic)
            If lDevice.DeviceReference > lLastDevice Then lLastDevice = lDevice.DeviceReference
            lNewKMTronicDevice = lDevice
        Next

        lNewKMTronicDevice = lNewDevice

        'Take the app version number of the cr project into acccount
        lNewDevice.DeviceReference = lLastDevice + 1

        ' Reference 500 gives "KMTronic Relay Device 1" and 503 gives 4.
        lDescription = lDescription & (lNewDevice.DeviceReference - 500 + 1)
        lNewDevice.Description = lDescription

        lNewDevice.Modified = True

        'Add new device to global device collection
        mCurrentConfig.Devices.Add(lNewDevice)

        'Add new device into treeview
        Dim lKMTronicNode As TreeNode = tvwHardware.Nodes(0).Nodes("KMTronicRoot")
        Dim lNewNode As TreeNode = lKMTronicNode.Nodes.Add("", lNewDevice.Description, 4, 4)
        lNewNode.Tag = lNewDevice

        lKMTronicNode.Expand()

        tvwHardware.SelectedNode = lNewNode

        tvwHardware_AfterSelect(tvwHardware, New TreeViewEventArgs(lNewNode))

        BeenEdited = True

    End Sub

End Class
