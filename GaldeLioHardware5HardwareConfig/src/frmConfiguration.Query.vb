' Builds and drives the form's device view from the hardware service. OpenServerConnection reads
' the service port from the profile's XML file and creates a duplex net.tcp channel into mServer,
' with this form as the callback object; mServer must exist before QueryHardware runs.
' QueryHardware fetches the device list, groups the devices under one folder node per type and
' stores each device in its node's Tag, then opens a separate Connection in mClient. Selecting a
' node loads that device into mCurrentDevice, fills the grid and moves the matching settings panel
' into fraConfig. The shared flags mbLoading and _ChangingDevice keep this reloading from counting
' as a user edit in BeenEdited.
#Region "Imports"

Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5

#End Region

Partial Public Class frmConfiguration
    Inherits System.Windows.Forms.Form
    Implements IHardwareCallback, IMessageFilter

    ''' <summary>
    ''' Fills the grid with one row per device line, in four blocks that follow each other: inputs,
    ''' extra inputs, outputs, extra outputs. The Line column runs on from one block to the next.
    ''' For example, 8 inputs, 0 extra inputs, 4 outputs and 2 extra outputs give 14 rows: inputs
    ''' are rows 0-7 labelled 1-8, outputs are rows 8-11 labelled 9-12, and extra outputs are rows
    ''' 12-13. A Nothing device returns at once and leaves the grid as it was.
    ''' </summary>
    Private Sub ShowDeviceDetails(ByRef device As DeviceBase)
        If device Is Nothing Then Return '---> ABORT

        ' Each row is read as device.Lines(row), so Lines is expected to hold its entries in this
        ' same block order and to have at least this many items.
        grdMain.RowCount = device.InputLineCount + device.ExtraInputLineCount + device.OutputLineCount + device.ExtraOutputLineCount

        Dim i As Integer
        With grdMain

            For i = 0 To device.InputLineCount - 1
                ' Row labels are one-based, so row index 0 shows as "1".
                .Rows(i).Cells(ColumnLine).Value = (i + 1).ToString()

                .Rows(i).Cells(ColumnType).Value = GetLineTypeDescription(device.Lines(i).LineType)
            Next i

            ' Extra inputs start right after the last input row, with no gap.
            Dim nExtraInputStart As Integer = device.InputLineCount
            For i = nExtraInputStart To device.InputLineCount + device.ExtraInputLineCount - 1
                .Rows(i).Cells(ColumnLine).Value = (i + 1).ToString
                .Rows(i).Cells(ColumnType).Value = GetLineTypeDescription(device.Lines(i).LineType)
            Next i

            ' Outputs start after every input row, extra ones included.
            Dim nOutputStart As Integer = device.InputLineCount + device.ExtraInputLineCount
            For i = nOutputStart To nOutputStart + device.OutputLineCount - 1
                .Rows(i).Cells(ColumnLine).Value = (i + 1).ToString()
                .Rows(i).Cells(ColumnType).Value = GetLineTypeDescription(device.Lines(i).LineType)
            Next i

            Dim nExtraOutputStart As Integer = nOutputStart + device.OutputLineCount
            For i = nExtraOutputStart To nExtraOutputStart + device.ExtraOutputLineCount - 1
                With .Rows(i)
                    .Cells(ColumnLine).Value = (i + 1).ToString()
                    .Cells(ColumnType).Value = GetLineTypeDescription(device.Lines(i).LineType)
                End With
            Next i

            ' A second pass over all lines, whatever their block, fills the description, colour
            ' and active-low columns. Lines.Count must not be larger than the RowCount set above,
            ' because rows are indexed directly.
            For i = 0 To device.Lines.Count - 1
                With .Rows(i)
                    .Cells(ColumnDescription).Value = If(device.Lines(i).Description, "") ' Display any previously set description.
                    ' The stored colour is an integer ARGB value. FromArgb(255, ...) ignores its
                    ' alpha byte and makes the cell fully opaque. The selection colour is set the
                    ' same way so that selecting the cell does not hide the line's colour.
                    .Cells(ColumnColor).Style.BackColor = System.Drawing.Color.FromArgb(255, System.Drawing.Color.FromArgb(device.Lines(i).Color))
                    .Cells(ColumnColor).Style.SelectionBackColor = System.Drawing.Color.FromArgb(255, System.Drawing.Color.FromArgb(device.Lines(i).Color))

                    ' Active-low lines show "Y" and all other lines show nothing.
                    .Cells(ColumnActiveLow).Value = IIf(device.Lines(i).ActiveLow, "Y", "")
                    SetAdvancedMatchLineColours()
                End With
            Next i

            ShowAdvancedVNDLineConfig(device)
        End With

        ' Network devices have no active-low setting, so the column and its label are hidden. The
        ' label's visibility also sets how much height the grid gets further down.
        grdMain.Columns(ColumnActiveLow).Visible = (device.Type <> HardwareDeviceTypeEnum.Network)
        lblActiveLowDesc.Visible = (device.Type <> HardwareDeviceTypeEnum.Network)

        mbLoading = True ' Stop change events triggering BeenEdited in the code below.
        txtDeviceDesc.Text = device.Description

        ' Each type that has its own settings panel moves that panel out of the hidden tab
        ' container into fraConfig, places it 8 px below the description box and makes it 50 px
        ' narrower than the frame. lblLineConfig then goes 12 px below the panel, and the grid is
        ' lined up with it afterwards.
        Select Case device.Type

            Case HardwareDeviceTypeEnum.Network ' The network config is on the common device config form.
                tabConfigHidden.Controls.Remove(pnlNetworkDevice)
                fraConfig.Controls.Add(pnlNetworkDevice)
                pnlNetworkDevice.Top = txtDeviceDesc.Top + txtDeviceDesc.Height + 8
                pnlNetworkDevice.Left = 18
                pnlNetworkDevice.Width = fraConfig.Width - 50
                lblLineConfig.Top = pnlNetworkDevice.Top + pnlNetworkDevice.Height + 12

                pnlNetworkDevice.Visible = True

                Dim thisDevice As VirtualNetworkDevice = TryCast(device, VirtualNetworkDevice)

                chkListenTCPEnabled.Checked = thisDevice.TcpListenEnabled
                txtListenTCPPort.Text = thisDevice.TcpListenPort
                ' The CheckedChanged handlers are called directly because setting Checked to the
                ' value it already has raises no event. Calling them makes the dependent controls
                ' match the loaded values in every case.
                chkListenTCPEnabled_CheckedChanged(chkListenTCPEnabled, EventArgs.Empty)

                chkListenUDPEnabled.Checked = thisDevice.UdpListenEnabled
                txtListenUDPPort.Text = thisDevice.UdpListenPort
                chkListenUDPEnabled_CheckedChanged(chkListenUDPEnabled, EventArgs.Empty)

                chkConnectTCP.Checked = thisDevice.TcpConnectEnabled
                txtConnectTCPIPAddress.Text = thisDevice.TcpConnectAddress
                txtConnectTCPPort.Text = thisDevice.TcpConnectPort
                chkKeepConnected.Checked = thisDevice.TcpConnectKeepConnected
                chkConnectTCP_CheckedChanged(chkConnectTCP, EventArgs.Empty)

                chkSendUDP.Checked = thisDevice.UdpSendEnabled
                txtConnectUDPIPAddress.Text = thisDevice.UdpSendAddress
                txtConnectUDPPort.Text = thisDevice.UdpSendPort
                chkSendUDP_CheckedChanged(chkSendUDP, EventArgs.Empty)

                txtLineOnExpression.Text = thisDevice.OnExpression
                txtLineOffExpression.Text = thisDevice.OffExpression

                ' The two option buttons are set from the match mode, and one handler call applies
                ' whichever mode is now checked.
                optTextMatchSingle.Checked = thisDevice.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.SingleString
                optTextMatchAdvanced.Checked = thisDevice.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.AdvancedRegex
                optTextMatchSingle_CheckedChanged(optTextMatchSingle, EventArgs.Empty)

                txtVNDTerminator.Text = thisDevice.Terminator

                chkVNDSendOnConnect.Checked = thisDevice.SendCommandOnConnect
                txtVNDSendOnConnect.Text = thisDevice.OnConnectCommand
                chkVNDSendOnConnect_CheckedChanged(chkVNDSendOnConnect, EventArgs.Empty)

                chkVNDUseComPort.Checked = thisDevice.UseComPort
                cboVNDComPort.SelectedItem = thisDevice.ComPort
                txtVNDComPortSettings.Text = thisDevice.ComPortSettings
                chkVNDUseComPort_CheckedChanged(chkVNDUseComPort, EventArgs.Empty)

            Case HardwareDeviceTypeEnum.RS232
                tabConfigHidden.Controls.Remove(pnlRS232)
                fraConfig.Controls.Add(pnlRS232)
                pnlRS232.Top = txtDeviceDesc.Top + txtDeviceDesc.Height + 8
                pnlRS232.Left = 18
                pnlRS232.Width = fraConfig.Width - 50
                lblLineConfig.Top = pnlRS232.Top + pnlRS232.Height + 12

                pnlRS232.Visible = True

                Dim thisDevice As RS232Device = TryCast(device, RS232Device)
                cboRS232SerialPort.SelectedItem = thisDevice.PortName

                ShowTextMatchModeColumns(False)

            Case HardwareDeviceTypeEnum.BmcmUsbPio
                tabConfigHidden.Controls.Remove(pnlBMCMUSBPIODevice)
                fraConfig.Controls.Add(pnlBMCMUSBPIODevice)
                pnlBMCMUSBPIODevice.Top = txtDeviceDesc.Top + txtDeviceDesc.Height + 8
                pnlBMCMUSBPIODevice.Left = 18
                pnlBMCMUSBPIODevice.Width = fraConfig.Width - 50
                lblLineConfig.Top = pnlBMCMUSBPIODevice.Top + pnlBMCMUSBPIODevice.Height + 12

                pnlBMCMUSBPIODevice.Visible = True

                Dim thisDevice As BmcmUsbPioDevice = TryCast(device, BmcmUsbPioDevice)
                txtBMCMDeviceIdOrSerial.Text = thisDevice.DeviceIdOrSerial

                ShowTextMatchModeColumns(False)

            Case HardwareDeviceTypeEnum.KMTronic
                tabConfigHidden.Controls.Remove(pnlKMTronicDevice)
                fraConfig.Controls.Add(pnlKMTronicDevice)
                pnlKMTronicDevice.Top = txtDeviceDesc.Top + txtDeviceDesc.Height + 8
                pnlKMTronicDevice.Left = 18
                pnlKMTronicDevice.Width = fraConfig.Width - 50
                lblLineConfig.Top = pnlKMTronicDevice.Top + pnlKMTronicDevice.Height + 12

                pnlKMTronicDevice.Visible = True

                Dim kmTronicConfig As KMTronicDevice = TryCast(device, KMTronicDevice)

                ' Any KMTronic type other than Udp shows the USB panel.
                If kmTronicConfig.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.Udp Then
                    optKMUDP.Checked = True
                    pnlKMUDP.Visible = True
                    pnlKMUSB.Visible = False
                Else
                    optKMUSB.Checked = True
                    pnlKMUDP.Visible = False
                    pnlKMUSB.Visible = True
                End If

                cboKMTronicSerialPort.SelectedItem = kmTronicConfig.PortName

                txtKMUDPaddress.Text = kmTronicConfig.LanIPAddress
                txtKMUDPSourcePort.Text = CStr(kmTronicConfig.LanUdpSourcePort)
                txtKMUDPDestinationPort.Text = CStr(kmTronicConfig.LanUdpDestinationPort)

                ShowTextMatchModeColumns(False)

            ' This case has no code, and VB Select Case does not fall through. BrSwitcher devices
            ' therefore move no panel and leave the layout from the previously shown device as it
            ' was.
            Case HardwareDeviceTypeEnum.BrSwitcher
            Case HardwareDeviceTypeEnum.SendAEQVirtualGPI
                tabConfigHidden.Controls.Remove(pnlAeqGpo)
                fraConfig.Controls.Add(pnlAeqGpo)
                pnlAeqGpo.Top = txtDeviceDesc.Top + txtDeviceDesc.Height + 8
                pnlAeqGpo.Left = 18
                pnlAeqGpo.Width = fraConfig.Width - 50
                lblLineConfig.Top = pnlAeqGpo.Top + pnlAeqGpo.Height + 12

                pnlAeqGpo.Visible = True

                Dim thisDevice As SendAEQVirtualGPI = TryCast(device, SendAEQVirtualGPI)
                txtAeqGpoIpAddress.Text = thisDevice.IPAddress

                ShowTextMatchModeColumns(False)

            ' Other types send every movable panel back to the form itself and hide it, and put
            ' lblLineConfig directly under the description box. pnlBrSwitcher is only hidden, not
            ' moved.
            Case Else
                lblLineConfig.Top = txtDeviceDesc.Top + txtDeviceDesc.Height + 12
                fraConfig.Controls.Remove(pnlNetworkDevice)
                Me.Controls.Add(pnlNetworkDevice)
                pnlNetworkDevice.Visible = False
                fraConfig.Controls.Remove(pnlBMCMUSBPIODevice)
                Me.Controls.Add(pnlBMCMUSBPIODevice)
                pnlBMCMUSBPIODevice.Visible = False
                fraConfig.Controls.Remove(pnlRS232)
                Me.Controls.Add(pnlRS232)
                pnlRS232.Visible = False
                fraConfig.Controls.Remove(pnlKMTronicDevice)
                Me.Controls.Add(pnlKMTronicDevice)
                pnlKMTronicDevice.Visible = False
                pnlBrSwitcher.Visible = False
                fraConfig.Controls.Remove(pnlAeqGpo)
                Me.Controls.Add(pnlAeqGpo)
                pnlAeqGpo.Visible = False

                ShowTextMatchModeColumns(False)
        End Select

        ' The grid fills the frame below lblLineConfig and leaves room for the active-low label
        ' when it is shown. For example, a frame height of 500, a grid top of 200 and a label
        ' height of 20 give 500-200-20-8 = 272; without the label the height is 292.
        grdMain.Top = lblLineConfig.Top
        If lblActiveLowDesc.Visible Then
            grdMain.Height = fraConfig.Height - grdMain.Top - lblActiveLowDesc.Height - 8
        Else
            grdMain.Height = fraConfig.Height - grdMain.Top - 8
        End If
        ' Anchoring to all four sides makes the grid grow and shrink with the frame after this
        ' sizing.
        grdMain.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or
            AnchorStyles.Bottom

        If _ChangingDevice = False Then ' "Loading back the changes" and not because they clicked a different node
            ' Set this to false here (not earlier) so if the network config form does instantly
            ' reconnect back to the hardware service these tmrQueryHardware events don't flag
            ' BeenEdited as True erroneously.
            BeenEdited = False
        End If

        ' Monitoring is only requested for the Enabled value, through the Connection that
        ' QueryHardware creates. Disabled and AlwaysEnabled devices do not subscribe here.
        If device.Availability = AvailabilityEnum.Enabled Then

            mClient.SubscribeToMonitoring()
        End If

        ' mbLoading is cleared only here, once every control has been set.
        mbLoading = False

    End Sub

    ''' <summary>
    ''' The timer is stopped first, so each Start leads to exactly one query.
    ''' </summary>
    Private Sub tmrQueryHardware_Tick(sender As Object, e As EventArgs) Handles tmrQueryHardware.Tick
        tmrQueryHardware.Stop()
        QueryHardware()
    End Sub

#Region "Hardware service server connection"
    ''' <summary>
    ''' Discards any earlier channel, reads the port and builds a duplex channel to the service on
    ''' this machine. The result of ReadTCPPortFromConfigFile is not used, so after it fails the
    ''' address is built from whatever mServicePort then holds.
    ''' </summary>
    Private Sub OpenServerConnection()

        ___BRDebug.EnterMethod()

        CloseServerConnection()

        ReadTCPPortFromConfigFile()


        ' This uses no transport security, and the second argument turns on reliable sessions for
        ' the binding.
        Dim binding As NetTcpBinding = New NetTcpBinding(SecurityMode.None, True)

        ' Every timeout is infinite, so a call to a service that stops responding waits without
        ' limit on the calling thread, including QueryHardware3 on the UI thread. The send
        ' timeout is the longest a socket takes (Integer.MaxValue ms, about 24 days).
        binding.SendTimeout = TimeSpan.FromMilliseconds(Integer.MaxValue)
        binding.ReceiveTimeout = TimeSpan.MaxValue
        binding.CloseTimeout = TimeSpan.MaxValue
        binding.OpenTimeout = TimeSpan.MaxValue
        ' Replies larger than 512000 bytes, such as a very long device list from QueryHardware3,
        ' are rejected by the channel.
        binding.MaxReceivedMessageSize = 512000

        Dim rs As ReliableSessionBindingElement = New ReliableSessionBindingElement()
        rs.MaxPendingChannels = 16384

        ' The optional session wraps the rs settings. An InactivityTimeout of MaxValue keeps an
        ' idle session from being dropped.
        Dim rsOpt As OptionalReliableSession = New OptionalReliableSession(rs)
        rsOpt.Enabled = True
        rsOpt.InactivityTimeout = TimeSpan.MaxValue
        Hardware.SetReliableSession(binding, rsOpt)

        Dim uriStr As String = "net.tcp://" & My.Computer.Name & ":" & mServicePort & "/GaldeLio.HardwareService5"
        Dim uri = New Uri(uriStr)
        Dim headers As AddressHeader() = New AddressHeader() {}
        Dim address As EndpointAddress = New EndpointAddress(uri, headers)

        ' Passing Me makes the service's callbacks arrive on this form's IHardwareCallback
        ' members.
        mFactory = New DuplexChannelFactory(Of IHardwareServer)(Me, binding, address)

        ' CreateChannel does not connect. WCF opens the channel on its first call, which is
        ' normally QueryHardware3.
        mServer = mFactory.CreateChannel()

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Finds the service's port in the profile's HardwareService5.xml and stores it in
    ''' mServicePort. It returns False and shows a message box when the file is missing, cannot be
    ''' parsed, or holds a non-numeric or out-of-range port.
    ''' </summary>
    Public Function ReadTCPPortFromConfigFile() As Boolean
        ___BRDebug.EnterMethod()

        Dim appConfigFilePath As String = GaldeLio.HardwareServiceCore5.Hardware.ProfilePath(My.Application.ProfileName) & "\Hardware Service v5\HardwareService5.xml"
        If My.Computer.FileSystem.FileExists(appConfigFilePath) = False Then

            MsgBox("The TCP port number with which to connect to the GaldeLio " &
                "Hardware Service v5 could not be read as a configuration file does not exist " &
                "for profile '" & My.Application.ProfileName & "'." &
                StrDup(2, vbNewLine) & "The service may have failed to create a configuration file " &
                "for this profile.", MsgBoxStyle.Exclamation, My.Application.Info.Title)

            ___BRDebug.ExitMethod()

            Return False ' ---> Exit Function
        End If

        Dim x As Xml.XmlDocument = New Xml.XmlDocument()
        ' With no resolver, Load does not fetch any external resource that the file refers to.
        x.XmlResolver = Nothing

        Try
            x.Load(appConfigFilePath)

        Catch ex As Exception
            MsgBox("The TCP port number with which to connect to the GaldeLio " &
                   "Hardware Service v5 could not be read as the configuration file does not " &
                   "appear to be in the correct format.", MsgBoxStyle.Exclamation, My.Application.Info.Title)

            Return False ' ---> Exit Function
        End Try

        ' A missing tcpPort element still returns True and leaves mServicePort unchanged.
        Dim portNumNode = x.SelectSingleNode("galdeLio.HardwareService5/tcpPort")

        If portNumNode IsNot Nothing Then

            ' IsNumeric accepts text such as "8000.6", which Val reads as 8000.6 and CInt rounds
            ' to 8001.
            If IsNumeric(portNumNode.InnerText) Then
                mServicePort = CInt(Val(portNumNode.InnerText))

                ' The range 0 to 65535 includes both ends. A value outside it resets mServicePort
                ' to 0 before returning False.
                If mServicePort < 0 Or mServicePort > 65535 Then
                    MsgBox("The TCP port number with which to connect to the GaldeLio " &
                           "Hardware Service v5 could not be used as it is outside the valid " &
                           "range of " & 0 & " to " & 65535 & ".", MsgBoxStyle.Exclamation,
                                   My.Application.Info.Title)

                    mServicePort = 0

                    Return False ' ---> Exit Function
                End If

            Else
                MsgBox("The TCP port number with which to connect to the GaldeLio " &
                       "Hardware Service v5 could not be used as it is an invalid value.",
                               MsgBoxStyle.Exclamation, My.Application.Info.Title)

                Return False ' ---> Exit Function
            End If
        End If
        ___BRDebug.ExitMethod()

        Return True
    End Function


    ''' <summary>
    ''' Tears down the WCF channel, its factory and the monitoring Connection. Abort is used instead
    ''' of Close because Close would wait up to the binding's unlimited CloseTimeout. Exceptions
    ''' from the factory's Abort are swallowed. mServer, mFactory and mClient keep their references
    ''' after this.
    ''' </summary>
    Private Sub CloseServerConnection()

        ___BRDebug.EnterMethod()

        Dim channel As IClientChannel = Nothing

        Try
            ' The proxy returned by CreateChannel also implements IClientChannel. TryCast gives
            ' Nothing when no channel exists yet.
            channel = TryCast(mServer, IClientChannel)

            If channel Is Nothing = False Then
                channel.Abort()
            End If

        Catch ex As Exception
            If channel Is Nothing = False Then
                channel.Abort()
            End If
        End Try

        Try
            If mFactory IsNot Nothing Then
                mFactory.Abort()
            End If

        Catch ex As Exception

        End Try

        If mClient IsNot Nothing Then
            mClient.Disconnect()
        End If

        ___BRDebug.ExitMethod()
    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds the device tree from a fresh QueryHardware3 call on the UI thread, then reconnects
    ''' the monitoring client. mCurrentConfig and the tree are cleared before the call, so a failed
    ''' query leaves both empty.
    ''' </summary>
    Private Sub QueryHardware()

        ___BRDebug.EnterMethod()

        cmdRefresh.Enabled = False
        lblQuerying.Visible = True
        ' Update paints the label at once, because the blocking service call that follows holds up
        ' the message loop.
        lblQuerying.Update()
        Me.Cursor = Cursors.WaitCursor

        mCurrentConfig = Nothing

        tvwHardware.Nodes.Clear()

        Try
            mCurrentConfig = mServer.QueryHardware3()

        Catch ex As Exception
            ___BRDebug.ReportError(" querying the hardware server ", ex, False)

            ' Refresh is enabled again so the user can retry the query.
            cmdRefresh.Enabled = True
            lblQuerying.Visible = False
            Me.Cursor = Cursors.Default

            Return ' ---> EXIT SUB
        End Try

        ' The root and all nine category folders are created on every query, in this fixed order,
        ' even when they stay empty.
        Dim root As TreeNode = tvwHardware.Nodes.Add("Root", "Hardware Devices", Icon_Folder, Icon_Folder)

        With root.Nodes
            Dim nodeAdvantechRoot As TreeNode = .Add("DAQRoot", "Advantech DAQNavi Devices",
                                                     Icon_Folder, Icon_Folder)
            Dim nodeBMCMRoot As TreeNode = .Add("BMCMRoot", "BMCM USB-PIO Devices",
                                                Icon_Folder, Icon_Folder)
            Dim nodeJoystickRoot As TreeNode = .Add("JoyRoot", "Joystick Devices",
                                                    Icon_Folder, Icon_Folder)
            Dim nodeKMTronicRoot As TreeNode = .Add("KMTronicRoot", "KMTronic Relay Devices",
                                                    Icon_Folder, Icon_Folder)
            Dim nodeSerialRoot As TreeNode = .Add("SerialRoot", "Serial Port Devices",
                                                  Icon_Folder, Icon_Folder)
            Dim nodeNetworkRoot As TreeNode = .Add("NetworkRoot", "Virtual Network Devices",
                                                   Icon_Folder, Icon_Folder)
            Dim nodeAeqGpoRoot As TreeNode = .Add("AeqGpoRoot", "Receive From AEQ Virtual GPO",
                                                  Icon_Folder, Icon_Folder)
            Dim nodeAeqGpiRoot As TreeNode = .Add("AeqGpiRoot", "Send To AEQ Virtual GPI",
                                                  Icon_Folder, Icon_Folder)
            Dim nodeXKeysRoot As TreeNode = .Add("XKeysRoot", "X-Keys Devices",
                                                 Icon_Folder, Icon_Folder)

            ' A device whose type has no case below, such as BrSwitcher, keeps parentNode as
            ' Nothing and is not added to the tree.
            For Each dev As DeviceBase In mCurrentConfig.Devices
                Dim parentNode As TreeNode = Nothing
                Dim imageIndex As Integer = -1

                Select Case dev.Type

                    Case HardwareDeviceTypeEnum.Advantech
                        imageIndex = Icon_HardwareCard
                        parentNode = nodeAdvantechRoot

                    Case HardwareDeviceTypeEnum.Joystick
                        imageIndex = Icon_Joystick
                        parentNode = nodeJoystickRoot

                    Case HardwareDeviceTypeEnum.Network
                        imageIndex = Icon_Network
                        parentNode = nodeNetworkRoot

                    Case HardwareDeviceTypeEnum.RS232
                        imageIndex = Icon_RS232
                        parentNode = nodeSerialRoot

                    Case HardwareDeviceTypeEnum.BmcmUsbPio
                        imageIndex = Icon_BMCMUSBPIO
                        parentNode = nodeBMCMRoot


                    Case HardwareDeviceTypeEnum.KMTronic
                        imageIndex = Icon_KMTronic
                        parentNode = nodeKMTronicRoot

                    Case HardwareDeviceTypeEnum.SendAEQVirtualGPI
                        imageIndex = Icon_AeqGpi
                        parentNode = nodeAeqGpiRoot

                    Case HardwareDeviceTypeEnum.ReceiveAEQVirtualGPO
                        imageIndex = Icon_AeqGpo
                        parentNode = nodeAeqGpoRoot

                    Case HardwareDeviceTypeEnum.XKeys
                        imageIndex = Icon_XKeys
                        parentNode = nodeXKeysRoot

                End Select

                If parentNode Is Nothing = False Then

                    Dim newNode As TreeNode
                    If imageIndex > -1 Then
                        newNode = parentNode.Nodes.Add("", "",
                                                       imageIndex, imageIndex)
                    Else
                        newNode = parentNode.Nodes.Add("", "")
                    End If

                    ' The Tag holds the queried device. AfterSelect and chkEnabled_CheckedChanged
                    ' read it back from the selected node.
                    newNode.Tag = dev

                    SetTreeNodeText(newNode)

                End If

            Next

        End With

        ' Only the category folders are checked. When none of them has a child, a grey placeholder
        ' is added under the root.
        If root.Nodes.Cast(Of TreeNode).All(Function(n) n.Nodes.Count = 0) Then
            root.Nodes.Add("NoDevices", "No compatible devices found.", Icon_Exclamation, Icon_Exclamation).ForeColor = Color.Gray

        End If

        root.ExpandAll()

        tvwHardware.SelectedNode = root
        tvwHardware.Focus()

        ' The root has no device in its Tag, so this call hides the device controls. It is called
        ' directly so that this state applies even if setting SelectedNode raised no AfterSelect
        ' event.
        tvwHardware_AfterSelect(Me, New TreeViewEventArgs(
                                root, TreeViewAction.ByMouse))

        cmdRefresh.Enabled = True
        lblQuerying.Visible = False


        ' The connection of an earlier query is closed before a new one is opened.
        mClient?.Disconnect()
        ' mClient is a Connection separate from the WCF channel, made to this machine on port
        ' 12542. ShowDeviceDetails uses it to subscribe to monitoring.
        mClient = New Connection("HWConfig")

        mClient.Server.Address = My.Computer.Name
        mClient.Server.Port = 12542

        mClient.Connect()

        Me.Cursor = Cursors.Default

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' When there are unsaved edits, Cancel stops here. Yes saves first and skips the query if Save
    ''' returns False. No drops the edits and queries.
    ''' </summary>
    Private Sub cmdRefresh_Click(sender As Object, e As EventArgs) Handles cmdRefresh.Click
        Dim bDoQuery As Boolean = True

        If BeenEdited Then
            Dim bResult As MsgBoxResult = MsgBox("The configuration has been modified.  " &
                                                 "Do you want to save your changes before " &
                                                 "re-querying the server's hardware?",
                                                 MsgBoxStyle.YesNoCancel Or
                                                 MsgBoxStyle.Question, My.Application.Info.Title)

            Select Case bResult

                Case MsgBoxResult.Cancel
                    Return ' ---> EXIT SUB

                Case MsgBoxResult.Yes
                    If Save() = False Then
                        bDoQuery = False
                    End If

                Case MsgBoxResult.No
                    ' Continue (nothing special to do)

            End Select

        End If

        If bDoQuery Then
            QueryHardware()
            ' This is reset after the query, because reselecting the root inside QueryHardware can
            ' go through handlers that set BeenEdited.
            BeenEdited = False

        End If
    End Sub

    ''' <summary>
    ''' Shows the selected node's device, preferring the copy from the configuration when
    ''' GetConfigDevice returns one. _ChangingDevice stays True for the whole method, so
    ''' ShowDeviceDetails does not clear BeenEdited while it runs. On folder nodes, mCurrentDevice
    ''' keeps its previous value.
    ''' </summary>
    Private Sub tvwHardware_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvwHardware.AfterSelect
        _ChangingDevice = True ' Set back to False at the end of this sub.
        Dim device As DeviceBase = TryCast(e.Node.Tag, DeviceBase)
        Dim bEnabled As Boolean = False

        If device IsNot Nothing Then

            ' Use the device in the config file if it exists (otherwise leave it as the configdevice.)
            Dim cfgDevice As DeviceBase = GetConfigDevice()

            If cfgDevice Is Nothing = False Then
                device = cfgDevice

            End If

            mCurrentDevice = device
            bEnabled = (mCurrentDevice.Availability = AvailabilityEnum.Enabled)

            chkEnabled.Visible = True
            ' AlwaysEnabled devices show the box but it cannot be changed.
            chkEnabled.Enabled = (mCurrentDevice.Availability <> AvailabilityEnum.AlwaysEnabled)
            ' If this differs from the box's current state, chkEnabled_CheckedChanged runs, which
            ' reloads the details; its BeenEdited is ignored while _ChangingDevice is set.
            chkEnabled.Checked = bEnabled

        Else
            chkEnabled.Visible = False

        End If

        ' For a folder node the device is Nothing, so ShowDeviceDetails returns at once. The grid
        ' keeps its old rows, and ShowDeviceFrame(False) hides them.
        ShowDeviceDetails(device)
        ShowDeviceFrame(bEnabled)

        _ChangingDevice = False
    End Sub

    ''' <summary>
    ''' Shows or hides the device controls and the settings panel for mCurrentDevice's type.
    ''' bEnabled is not changed. Because each type test comes after AndAlso, mCurrentDevice is read
    ''' only when bShowControls is True.
    ''' </summary>
    Private Sub ShowDeviceFrame(ByRef bEnabled As Boolean)

        Dim bShowControls As Boolean = bEnabled

        lblDeviceName.Visible = bShowControls
        txtDeviceDesc.Visible = bShowControls
        ' lblLineConfig is always hidden, but its Top is still used by ShowDeviceDetails to place
        ' the grid.
        lblLineConfig.Visible = False
        grdMain.Visible = bShowControls

        With grdMain
            ' When hidden, the grid's colours are also set to ButtonFace, so its contents blend
            ' into the form.
            If grdMain.Visible Then
                .BackgroundColor = Color.FromKnownColor(KnownColor.AppWorkspace)
                .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
                .ForeColor = Color.Black
                .ColumnHeadersVisible = True

            Else
                .BackgroundColor = Color.FromKnownColor(KnownColor.ButtonFace)
                .ColumnHeadersDefaultCellStyle.ForeColor = Color.FromKnownColor(KnownColor.ButtonFace)
                .ForeColor = Color.FromKnownColor(KnownColor.ButtonFace)
                .ColumnHeadersVisible = False

            End If
        End With


        lblActiveLowDesc.Visible = (bShowControls = True AndAlso
                                    mCurrentDevice.Type <> HardwareDeviceTypeEnum.Network)
        ' chkEnabled is visible only when a device node is selected, so this message appears on
        ' folder nodes.
        lblNoDeviceSelected.Visible = (chkEnabled.Visible = False)

        pnlNetworkDevice.Visible = (bShowControls = True AndAlso
                                    mCurrentDevice.Type = HardwareDeviceTypeEnum.Network)
        pnlBMCMUSBPIODevice.Visible = (bShowControls = True AndAlso
                                       mCurrentDevice.Type = HardwareDeviceTypeEnum.BmcmUsbPio)
        pnlKMTronicDevice.Visible = (bShowControls = True AndAlso
                                     mCurrentDevice.Type = HardwareDeviceTypeEnum.KMTronic)
        pnlRS232.Visible = (bShowControls = True AndAlso
                            mCurrentDevice.Type = HardwareDeviceTypeEnum.RS232)
        ' This panel belongs to SendAEQVirtualGPI, the same type for which ShowDeviceDetails moves
        ' it into the frame.
        pnlAeqGpo.Visible = (bShowControls = True AndAlso
                             mCurrentDevice.Type = HardwareDeviceTypeEnum.SendAEQVirtualGPI)
        cmdDAQInfo.Visible = (bShowControls = True AndAlso
                              mCurrentDevice.Type = HardwareDeviceTypeEnum.Advantech)

        cmdLoadPreset.Enabled = bShowControls
        cmdSavePreset.Enabled = bShowControls
    End Sub

    ''' <summary>
    ''' Updates the device stored in the selected node, not mCurrentDevice, which may be the
    ''' configuration's copy. AlwaysEnabled devices keep their availability. The node text is
    ''' refreshed and the details and frame are drawn again.
    ''' </summary>
    Private Sub chkEnabled_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnabled.CheckedChanged

        Dim device As DeviceBase = TryCast(tvwHardware.SelectedNode?.Tag, DeviceBase)

        If device IsNot Nothing Then

            If device.Availability <> AvailabilityEnum.AlwaysEnabled Then
                device.Availability = If(chkEnabled.Checked, AvailabilityEnum.Enabled,
                                         AvailabilityEnum.Disabled)
            End If
            SetTreeNodeText(tvwHardware.SelectedNode)
        End If

        ShowDeviceDetails(device)

        Dim bEnabled As Boolean = (device IsNot Nothing AndAlso device.Availability = AvailabilityEnum.Enabled)
        ShowDeviceFrame(bEnabled)
        ' This is set after ShowDeviceDetails, because that method clears BeenEdited when
        ' _ChangingDevice is False; in the other order, a user's toggle would not be recorded.
        BeenEdited = True

    End Sub

End Class
