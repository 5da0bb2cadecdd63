' Handles the device-settings part of the configuration form, where user edits are applied to the
' selected device and the whole configuration is flagged as changed. Most handlers only set
' BeenEdited or select a text box's contents on focus, and some skip the flag while mbLoading is
' set. The others change the shared mCurrentConfig and mCurrentDevice state and then refresh the
' tree or the line grid: they remove or delete a device, switch a KMTronic device between UDP and
' USB, edit a network device's per-line command times, and toggle the text match mode. Port checks
' report a conflict by throwing. Loading a preset first snapshots the current device as JSON so
' that any failure can restore it.
#Region "Imports"

Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports Newtonsoft.Json

#End Region

Partial Public Class frmConfiguration
    Inherits System.Windows.Forms.Form
    Implements IHardwareCallback
    Implements IMessageFilter

#Region "Tree context menu clicks"

    ''' <summary>
    ''' Removes the device of the selected tree node after a Yes/No prompt whose default button is
    ''' No. It drops the device from both the configuration and the tree, then moves the selection
    ''' to the parent node and redraws the details panel for it.
    ''' </summary>
    Private Sub mnuRemoveDevice_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRemoveDevice.Click
        Dim mNode As TreeNode = Me.tvwHardware.SelectedNode
        If mNode IsNot Nothing Then
            Dim mDevice As DeviceBase = TryCast(mNode.Tag, DeviceBase)

            ' TryCast gives Nothing for nodes whose Tag is not a DeviceBase, and AndAlso then
            ' skips the prompt, so such nodes are left alone.
            If mDevice IsNot Nothing AndAlso MsgBox(String.Format("Are you sure you want to remove the device '{0}' ?", mDevice.Description), MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, My.Application.Info.Title) = MsgBoxResult.Yes Then
                ' The parent is read before removal because a detached TreeNode no longer reports
                ' its parent.
                Dim nParent As TreeNode = mNode.Parent

                mCurrentConfig.Devices.Remove(mDevice)
                Me.tvwHardware.Nodes.Remove(mNode)
                ' The current device is cleared so no later edit handler writes into the removed
                ' device.
                Me.mCurrentDevice = Nothing
                BeenEdited = True

                Me.tvwHardware.SelectedNode = nParent
                ' The selection handler is called directly so the details panel is rebuilt for the
                ' parent node straight after the removal.
                Me.tvwHardware_AfterSelect(Me.tvwHardware, New TreeViewEventArgs(nParent, TreeViewAction.ByMouse))

                lblError.Visible = False
                Me.tvwHardware.Focus()

            End If
        End If
    End Sub

#End Region

#Region "Edit Events"
    ''' <summary>
    ''' This handler does not test mbLoading, so text set in code, and not only typing, marks the
    ''' configuration as edited.
    ''' </summary>
    Private Sub txtTCPPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtListenTCPPort.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtUDPPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtListenUDPPort.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtIPAddress_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtConnectTCPIPAddress.GotFocus
        ' SelectAll is queued with BeginInvoke so it runs after focus handling ends; called
        ' directly inside GotFocus, a mouse click that places the caret would undo the selection.
        Me.BeginInvoke(New Action(Sub() Me.txtConnectTCPIPAddress.SelectAll()))
    End Sub

    Private Sub txtIPAddress_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtConnectTCPIPAddress.TextChanged
        Me.BeenEdited = True
    End Sub
    Private Sub txtLineOnExpression_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLineOnExpression.GotFocus
        Me.BeginInvoke(New Action(Sub() Me.txtLineOnExpression.SelectAll()))
    End Sub

    Private Sub txtLineOnExpression_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLineOnExpression.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtLineOffExpression_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLineOffExpression.GotFocus
        Me.BeginInvoke(New Action(Sub() Me.txtLineOffExpression.SelectAll()))
    End Sub

    Private Sub txtLineOffExpression_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLineOffExpression.TextChanged
        Me.BeenEdited = True
    End Sub
    Private Sub chkListenTCPEnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkListenTCPEnabled.CheckedChanged
        ' The enabled state of the dependent network inputs is refreshed first, so it follows the
        ' new check state before the edit is recorded.
        EnableNetworkDeviceControls()
        Me.BeenEdited = True
    End Sub


    Private Sub chkListenUDPEnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkListenUDPEnabled.CheckedChanged
        EnableNetworkDeviceControls()
        Me.BeenEdited = True
    End Sub

    Private Sub chkConnectTCP_CheckedChanged(sender As Object, e As EventArgs) Handles chkConnectTCP.CheckedChanged
        EnableNetworkDeviceControls()
        Me.BeenEdited = True
    End Sub

    Private Sub chkSendUDP_CheckedChanged(sender As Object, e As EventArgs) Handles chkSendUDP.CheckedChanged
        EnableNetworkDeviceControls()
        Me.BeenEdited = True
    End Sub

    Private Sub txtConnectUDPIPAddress_TextChanged(sender As Object, e As EventArgs) Handles txtConnectUDPIPAddress.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtConnectUDPIPAddress_GotFocus(sender As Object, e As EventArgs) Handles txtConnectUDPIPAddress.GotFocus
        Me.BeginInvoke(New Action(Sub() Me.txtConnectUDPIPAddress.SelectAll()))
    End Sub


    Private Sub txtConnectTCPPort_TextChanged(sender As Object, e As EventArgs) Handles txtConnectTCPPort.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtConnectTCPPort_GotFocus(sender As Object, e As EventArgs) Handles txtConnectTCPPort.GotFocus
        Me.BeginInvoke(New Action(Sub() Me.txtConnectTCPPort.SelectAll()))
    End Sub

    Private Sub txtConnectUDPPort_TextChanged(sender As Object, e As EventArgs) Handles txtConnectUDPPort.TextChanged
        Me.BeenEdited = True
    End Sub


    Private Sub txtConnectUDPPort_GotFocus(sender As Object, e As EventArgs) Handles txtConnectUDPPort.GotFocus
        Me.BeginInvoke(New Action(Sub() Me.txtConnectUDPPort.SelectAll()))
    End Sub

    Private Sub chkKeepConnected_CheckedChanged(sender As Object, e As EventArgs) Handles chkKeepConnected.CheckedChanged
        Me.BeenEdited = True
    End Sub

    Private Sub cboCOMPort_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' mbLoading suppresses the edited flag while the form itself fills the controls, so only
        ' user changes count.
        If Not mbLoading Then
            Me.BeenEdited = True
        End If
    End Sub

    ''' <summary>
    ''' The interface requires this member, but the body is empty, so configuration changes
    ''' announced through this callback do not alter what the form shows.
    ''' </summary>
    Public Sub HardwareConfigurationChanged(ByVal NewConfig As HardwareConfiguration) Implements IHardwareCallback.HardwareConfigurationChanged

    End Sub

#End Region

#Region "BMCM"
    Private Sub txtBMCMDeviceIdOrSerial_GotFocus(sender As Object, e As EventArgs) Handles txtBMCMDeviceIdOrSerial.GotFocus
        Me.BeginInvoke(New Action(Sub() Me.txtBMCMDeviceIdOrSerial.SelectAll()))
    End Sub

    Private Sub txtBMCMDeviceIdOrSerial_TextChanged(sender As Object, e As EventArgs) Handles txtBMCMDeviceIdOrSerial.TextChanged
        ' As with the COM port combo, changes made while mbLoading is set do not mark the
        ' configuration as edited.
        If Not mbLoading Then
            Me.BeenEdited = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Deletes a device configuration for good, taking the node from cmsDeleteDevice.Tag rather
    ''' than from the tree selection. The selection then moves to the first root node.
    ''' </summary>
    Private Sub mnuDeleteDevice_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDeleteDevice.Click
        Dim mNode As TreeNode = TryCast(Me.cmsDeleteDevice.Tag, TreeNode)
        If mNode IsNot Nothing Then
            Dim mDevice As DeviceBase = TryCast(mNode.Tag, DeviceBase)
            ' Only devices whose Availability is NotAvailable can be deleted this way; for any
            ' other device the click does nothing and no prompt appears.
            If mDevice IsNot Nothing AndAlso mDevice.Availability = AvailabilityEnum.NotAvailable Then
                If MsgBox("Are you sure you want to permanently delete this device configuration ?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, My.Application.Info.Title) = MsgBoxResult.Yes Then
                    mCurrentConfig.Devices.Remove(mDevice)
                    Me.tvwHardware.Nodes.Remove(mNode)
                    ' The first root node becomes the selection after removal, and mCurrentDevice
                    ' is cleared so the deleted device is no longer edited.
                    Me.tvwHardware.SelectedNode = Me.tvwHardware.Nodes(0)
                    Me.mCurrentDevice = Nothing
                    Me.BeenEdited = True
                End If
            End If
        End If
    End Sub

    Private Sub txtKMUDPaddress_GotFocus(sender As Object, e As EventArgs) Handles txtKMUDPaddress.GotFocus
        Me.BeginInvoke(New Action(Sub() Me.txtKMUDPaddress.SelectAll()))
    End Sub

    Private Sub txtKMUDPDestinationPort_GotFocus(sender As Object, e As EventArgs) Handles txtKMUDPDestinationPort.GotFocus
        Me.BeginInvoke(New Action(Sub() Me.txtKMUDPDestinationPort.SelectAll()))
    End Sub

    Private Sub txtKMUDPSourcePort_GotFocus(sender As Object, e As EventArgs) Handles txtKMUDPSourcePort.GotFocus
        Me.BeginInvoke(New Action(Sub() Me.txtKMUDPSourcePort.SelectAll()))
    End Sub

    ''' <summary>
    ''' Click is handled instead of CheckedChanged, and SetKMType reads the radio state after the
    ''' click has applied it.
    ''' </summary>
    Private Sub optKMUDP_Click(sender As Object, e As EventArgs) Handles optKMUDP.Click
        SetKMType()
        Me.BeenEdited = True
    End Sub

    Private Sub optKMUSB_Click(sender As Object, e As EventArgs) Handles optKMUSB.Click
        SetKMType()
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' Precondition: mCurrentDevice is a KMTronicDevice or Nothing. CType throws
    ''' InvalidCastException for any other device type, and the IsNot Nothing test covers only the
    ''' empty case.
    ''' </summary>
    Private Sub SetKMType()
        Dim lKMTronicDevice As KMTronicDevice = CType(mCurrentDevice, KMTronicDevice)
        If lKMTronicDevice IsNot Nothing Then
            ' The UDP option selects UDP mode and shows only the UDP panel; any other state of the
            ' pair counts as USB and shows only the USB panel.
            If optKMUDP.Checked Then
                lKMTronicDevice.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.UDP
                Me.pnlKMUDP.Visible = True
                Me.pnlKMUSB.Visible = False
            Else
                lKMTronicDevice.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.USB
                Me.pnlKMUDP.Visible = False
                Me.pnlKMUSB.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Throws, with a message meant for the user, when a TCP listen port clashes with the service
    ''' port or with another network device that is listening on TCP. For example, device 3 asking
    ''' for 5000 while device 7 has TcpListenEnabled on 5000 throws naming device 7; if device 7 has
    ''' TCP listening turned off, there is no clash.
    ''' </summary>
    Private Sub CheckTcpPortIsAvailable(deviceReference As Integer, port As Integer)
        If port = mServicePort Then
            Throw New Exception(String.Format("TCP Port {0} is already in use by the Hardware Service.", port))
        End If

        ' The device's own reference is excluded, so keeping its current port does not count as a
        ' clash with itself.
        Dim query = From d In mCurrentConfig.Devices.OfType(Of VirtualNetworkDevice)() Where d.DeviceReference <> deviceReference

        ' Only the other virtual network devices are checked; other kinds of device have no
        ' listen ports.
        For Each d As VirtualNetworkDevice In query
            If d.TcpListenEnabled Then
                If d.TcpListenPort = port Then
                    Throw New Exception(String.Format("TCP Port {0} is already in use by device '{1}'.", port, d.Description))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same rules as the TCP check, except that the service port is not compared here, so only
    ''' other network devices with UDP listening enabled can cause a clash.
    ''' </summary>
    Private Sub CheckUdpPortIsAvailable(deviceReference As Integer, port As Integer)
        Dim query = From d In mCurrentConfig.Devices.OfType(Of VirtualNetworkDevice)() Where d.DeviceReference <> deviceReference

        For Each d As VirtualNetworkDevice In query
            If d.UdpListenEnabled Then
                If d.UdpListenPort = port Then
                    Throw New Exception(String.Format("UDP Port {0} is already in use by device '{1}'.", port, d.Description))
                End If
            End If
        Next
    End Sub

    Private Sub cboKMUSBPort_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboKMTronicSerialPort.SelectedIndexChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtKMUDPaddress_TextChanged(sender As Object, e As EventArgs) Handles txtKMUDPaddress.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtKMUDPDestinationPort_TextChanged(sender As Object, e As EventArgs) Handles txtKMUDPDestinationPort.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtKMUDPSourcePort_TextChanged(sender As Object, e As EventArgs) Handles txtKMUDPSourcePort.TextChanged
        Me.BeenEdited = True
    End Sub


    Private Sub grdMain_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdMain.CellContentClick
        If e.ColumnIndex = ColumnVNDTime AndAlso e.RowIndex >= 0 Then
            Dim lNetworkDevice As VirtualNetworkDevice = TryCast(Me.mCurrentDevice, VirtualNetworkDevice)
            If lNetworkDevice IsNot Nothing Then

                Using dlg As frmVNDLineTime = New frmVNDLineTime()
                    dlg.Text = String.Format("Line Command Times [Line {0}]", e.RowIndex + 1)

                    ' The dialog edits a new command object, not the stored one, so pressing
                    ' Cancel leaves the device's line commands untouched.
                    Dim cmd As VNDLineCommand = New VNDLineCommand()
                    dlg.LineCommand = cmd
                    cmd.LineNumber = e.RowIndex + 1
                    ' An existing command is found by LineNumber, not by its position in
                    ' LineCommands, so the list can be in any order and may skip lines.
                    Dim commandLine As VNDLineCommand = (From lc As VNDLineCommand In lNetworkDevice.LineCommands Where lc.LineNumber = e.RowIndex + 1).FirstOrDefault()
                    If commandLine IsNot Nothing Then
                        cmd.TimeType = commandLine.TimeType
                        cmd.OffCommand = commandLine.OffCommand
                        cmd.OnCommand = commandLine.OnCommand
                        ' Each time entry is copied into a new VNDLineTime so that dialog edits do
                        ' not change the stored times before OK.
                        For Each t As VNDLineTime In commandLine.Times
                            cmd.Times.Add(New VNDLineTime() With {.DayOfWeek = t.DayOfWeek, .StartTime = t.StartTime, .EndTime = t.EndTime})
                        Next
                    End If

                    If dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                        If commandLine IsNot Nothing Then
                            commandLine.TimeType = cmd.TimeType
                            commandLine.OffCommand = cmd.OffCommand
                            commandLine.OnCommand = cmd.OnCommand
                            ' On OK the dialog's Times list itself is given to the stored command,
                            ' and the edited command's other fields are copied across.
                            commandLine.Times = cmd.Times
                        Else
                            ' A line with no stored command gets the dialog's object added, even
                            ' if the user set no times.
                            lNetworkDevice.LineCommands.Add(cmd)
                        End If
                        ' The device details are redrawn so the grid shows the new time settings.
                        ShowDeviceDetails(mCurrentDevice)
                        Me.BeenEdited = True
                    End If

                End Using
            End If
        End If
    End Sub

    Private Sub txtAeqGpoIpAddress_TextChanged(sender As Object, e As EventArgs) Handles txtAeqGpoIpAddress.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtAeqGpiIpAddress_TextChanged(sender As Object, e As EventArgs)
        Me.BeenEdited = True
    End Sub

    Private Sub CmdDAQInfo_Click(sender As Object, e As EventArgs) Handles cmdDAQInfo.Click
        Try
            ' CType throws if the current device is not a DAQNaviDevice; that error, and any error
            ' from reading the device, is caught and reported rather than left unhandled.
            MsgBox(DaqNaviDevices.GetDeviceInfo(CType(mCurrentDevice, DAQNaviDevice)), MsgBoxStyle.Information, My.Application.Info.Title)
        Catch ex As Exception
            ReportError("reading DAQNavi device information", ex, False)
        End Try
    End Sub

    Private Sub optTextMatchSingle_CheckedChanged(sender As Object, e As EventArgs) Handles optTextMatchSingle.CheckedChanged
        ' mCurrentDevice must not be Nothing here, because its Type is read without a check.
        If mCurrentDevice.Type = HardwareDeviceTypeEnum.VirtualNetworkDevice Then
            Dim lNetworkDevice As VirtualNetworkDevice = CType(mCurrentDevice, VirtualNetworkDevice)
            ' The mode is taken from optTextMatchSingle alone, so this handler and the one for the
            ' Advanced option always compute the same result, whichever of the two fires.
            lNetworkDevice.StringMatchMode = If(optTextMatchSingle.Checked, VirtualNetworkDevice.StringMatchEnum.Single, VirtualNetworkDevice.StringMatchEnum.Advanced)
            ShowTextMatchModeColumns(lNetworkDevice.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Advanced)
            Me.BeenEdited = True
        End If
    End Sub

    Private Sub optTextMatchAdvanced_CheckedChanged(sender As Object, e As EventArgs) Handles optTextMatchAdvanced.CheckedChanged
        If mCurrentDevice.Type = HardwareDeviceTypeEnum.VirtualNetworkDevice Then
            Dim lNetworkDevice As VirtualNetworkDevice = CType(mCurrentDevice, VirtualNetworkDevice)
            ' Reads optTextMatchSingle just as the Single handler does, so a switch that fires
            ' both handlers applies the same mode twice with no harm.
            lNetworkDevice.StringMatchMode = If(optTextMatchSingle.Checked, VirtualNetworkDevice.StringMatchEnum.Single, VirtualNetworkDevice.StringMatchEnum.Advanced)
            ShowTextMatchModeColumns(lNetworkDevice.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Advanced)
            Me.BeenEdited = True
        End If
    End Sub

    ''' <summary>
    ''' Advanced mode shows the On, Off, time-info and time columns and disables the single On and
    ''' Off expression boxes; single mode hides those columns and enables the boxes. The grid resize
    ''' handler is re-run after the visible columns change.
    ''' </summary>
    Private Sub ShowTextMatchModeColumns(ByVal isAdvanced As Boolean)
        grdMain.Columns(ColumnVNDOn).Visible = isAdvanced
        grdMain.Columns(ColumnVNDOff).Visible = isAdvanced
        grdMain.Columns(ColumnVNDTimeInfo).Visible = isAdvanced
        grdMain.Columns(ColumnVNDTime).Visible = isAdvanced
        SetAdvancedMatchLineColours()
        grdMain_Resize(grdMain, EventArgs.Empty)

        lblLineOnExpression.Enabled = Not isAdvanced
        txtLineOnExpression.Enabled = Not isAdvanced
        lblLineOffExpression.Enabled = Not isAdvanced
        txtLineOffExpression.Enabled = Not isAdvanced
    End Sub

    ''' <summary>
    ''' Assumes the grid has at least Lines.Count rows. Single mode resets cells 1, 4, 6, 7 and 8,
    ''' the cells that advanced mode greys.
    ''' </summary>
    Private Sub SetAdvancedMatchLineColours()
        Dim lNetworkDevice As VirtualNetworkDevice = TryCast(Me.mCurrentDevice, VirtualNetworkDevice)
        ' Any device that is not a network device is treated like single mode, so all its matching
        ' cells are reset to white.
        If lNetworkDevice Is Nothing OrElse lNetworkDevice.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Single Then
            'Reset all matching-field backgrounds to white
            For i = 0 To Me.mCurrentDevice.Lines.Count - 1
                grdMain.Rows(i).Cells(ColumnType).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.White)
                grdMain.Rows(i).Cells(ColumnVNDOn).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.White)
                grdMain.Rows(i).Cells(ColumnVNDOff).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.White)
                grdMain.Rows(i).Cells(ColumnVNDTimeInfo).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.White)
                grdMain.Rows(i).Cells(ColumnDescription).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.White)
            Next
            Exit Sub
        End If

        'Line-based timer needs to check if activation is disabled for the one line
        For i = 0 To Me.mCurrentDevice.Lines.Count - 1
            Dim lineNo = i + 1
            Dim lineCmd As VNDLineCommand = (From c As VNDLineCommand In lNetworkDevice.LineCommands Where c.LineNumber = lineNo).FirstOrDefault()
            ' In advanced mode a line with no command, or with TimeType None, is greyed to show it
            ' has no timed activation; other lines are set back to white.
            If lineCmd Is Nothing OrElse lineCmd.TimeType = VNDLineCommand.LineTimeEnum.None Then
                ' &HE0 is 224 in each of the red, green and blue channels, a light grey.
                Dim greyLevel = &HE0
                ' The outer FromArgb(255, colour) only forces full opacity on the colour it is
                ' given.
                grdMain.Rows(i).Cells(ColumnType).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.FromArgb(255, greyLevel, greyLevel, greyLevel))
                grdMain.Rows(i).Cells(ColumnVNDOn).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.FromArgb(255, greyLevel, greyLevel, greyLevel))
                grdMain.Rows(i).Cells(ColumnVNDOff).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.FromArgb(255, greyLevel, greyLevel, greyLevel))
                grdMain.Rows(i).Cells(ColumnVNDTimeInfo).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.FromArgb(255, greyLevel, greyLevel, greyLevel))
                grdMain.Rows(i).Cells(ColumnDescription).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.FromArgb(255, greyLevel, greyLevel, greyLevel))
            Else
                'Reset to white
                grdMain.Rows(i).Cells(ColumnType).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.White)
                grdMain.Rows(i).Cells(ColumnVNDOn).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.White)
                grdMain.Rows(i).Cells(ColumnVNDOff).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.White)
                grdMain.Rows(i).Cells(ColumnVNDTimeInfo).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.White)
                grdMain.Rows(i).Cells(ColumnDescription).Style.BackColor = System.Drawing.Color.FromArgb(255, Drawing.Color.White)
            End If
        Next
    End Sub

    Private Sub grdMain_Scroll(sender As Object, e As ScrollEventArgs) Handles grdMain.Scroll
        ' The floating edit box is only dealt with while it is visible. mGridScroll is set just
        ' for the duration of the ShowEditControl call, and the second argument is True only when
        ' exactly one cell is selected.
        If txtEdit.Visible Then
            mGridScroll = True
            ShowEditControl(False, grdMain.SelectedCells.Count = 1)
            mGridScroll = False
        End If
    End Sub

    ''' <summary>
    ''' Applies a preset file to the current device. The steps are: choose the file, snapshot the
    ''' device, check the preset's device type, reset the device, copy line settings and additional
    ''' parameters, then redraw. Any exception triggers a rollback to the snapshot before the error
    ''' is reported.
    ''' </summary>
    Private Sub cmdLoadPreset_Click(sender As Object, e As EventArgs) Handles cmdLoadPreset.Click
        Dim fileName As String = ""
        Using dlg As OpenFileDialog = New OpenFileDialog()
            dlg.Filter = "Hardware Device Preset Files (*.hwp)|*.hwp|All Files (*.*)|*.*"
            dlg.FilterIndex = 1
            dlg.FileName = "*.hwp"
            dlg.Title = "Select Preset File"
            dlg.CheckFileExists = True
            dlg.CheckPathExists = True
            dlg.Multiselect = False
            dlg.AddExtension = True
            dlg.DefaultExt = ".hwp"

            ' Cancelling the dialog leaves the device unchanged and takes no snapshot.
            If dlg.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If
            fileName = dlg.FileName
        End Using

        ' The snapshot is taken before Reset, so a rollback restores the device exactly as it was
        ' before the preset was applied.
        Dim oldHardwareService As String = JsonConvert.SerializeObject(mCurrentDevice)
        Dim x As Type = mCurrentDevice.GetType()

        ' load (update) the current device with the information in the selected preset
        Try
            ' 1. load the preset XML
            Dim doc As Xml.Linq.XDocument = Xml.Linq.XDocument.Load(fileName)

            ' The null-conditional operator turns a missing root or devicePreset element into
            ' Nothing, which is then reported as a malformed file.
            Dim presetNode As Xml.Linq.XElement = doc.Element("galdeLio.HardwareService5")?.Element("devicePreset")

            If presetNode Is Nothing Then
                Throw New InvalidOperationException("The preset file is malformed.")
            End If

            Dim deviceType As HardwareDeviceTypeEnum
            ' A missing deviceType attribute throws when Value is read, which also leads to the
            ' rollback. TryParse accepts a numeric string as well as a member name.
            If Not [Enum].TryParse(Of HardwareDeviceTypeEnum)(presetNode.Attribute("deviceType").Value, deviceType) Then
                Throw New InvalidOperationException("The Device Type of the preset was not recognised.")
            End If

            If deviceType <> Me.mCurrentDevice.Type Then
                Throw New InvalidOperationException("The Device Type of the preset is different to the current device.")
            End If

            ' Reset runs before the preset values are copied, so anything the preset does not set
            ' keeps the value Reset leaves.
            Me.mCurrentDevice.Reset()

            ' If the hardwareLines element is missing and the device has any lines, the query
            ' below throws on Nothing and the rollback runs.
            Dim hardwareLinesNode As Xml.Linq.XElement = presetNode.Element("hardwareLines")
            For Each hwl As Line In Me.mCurrentDevice.Lines
                ' Preset lines are matched to device lines by lineIndex, not by position. Preset
                ' entries with no matching lineIndex are ignored. A non-numeric lineIndex throws
                ' in CInt, which lands in the rollback below.
                Dim lineNode As Xml.Linq.XElement = (From ln As Xml.Linq.XElement In hardwareLinesNode.Elements("hardwareLine") Where CInt(ln.Element("lineIndex").Value) = hwl.LineIndex).FirstOrDefault()
                If lineNode IsNot Nothing Then
                    Dim lineType As String = lineNode.Element("lineType").Value
                    ' If parsing fails, TryParse writes the enum's zero value, and VB copies a
                    ' ByRef property argument back. An unrecognised name therefore sets LineType
                    ' to that zero value rather than keeping the old one.
                    [Enum].TryParse(Of HardwareLineTypeEnum)(lineType, hwl.LineType)
                    ' Val reads the leading number and gives 0 for Nothing, so "255" gives 255,
                    ' "12abc" gives 12, and a missing colour element gives 0.
                    hwl.Color = CInt(Val(lineNode.Element("colour")?.Value()))
                    ' Any non-zero number means active low: "1" gives True, while "0", "true"
                    ' (which Val reads as 0) and a missing element all give False.
                    hwl.ActiveLow = Not Val(lineNode.Element("activeLow")?.Value()) = 0
                    ' A missing description element keeps the line's current description.
                    hwl.Description = If(lineNode.Element("description")?.Value(), hwl.Description)
                End If
            Next
            Me.mCurrentDevice.SetAdditionalParametersXml(presetNode.Element("additionalParameters"))
            ShowDeviceDetails(mCurrentDevice)
            Me.BeenEdited = True
        Catch ex As Exception
            Try
                ' Rollback picks the concrete type from Type and assigns a new object to
                ' mCurrentDevice, which then takes the failed device's place in the configuration
                ' and the tree. A type not listed here keeps the partly applied preset. Errors
                ' during rollback are swallowed so the original error is still the one reported.
                Dim failedDevice As DeviceBase = mCurrentDevice
                Select Case mCurrentDevice.Type
                    Case HardwareDeviceTypeEnum.DAQNaviDevice
                        mCurrentDevice = JsonConvert.DeserializeObject(Of DAQNaviDevice)(oldHardwareService)
                    Case HardwareDeviceTypeEnum.ReceiverGPO
                        mCurrentDevice = JsonConvert.DeserializeObject(Of ReceiveAEQVirtualGPO)(oldHardwareService)
                    Case HardwareDeviceTypeEnum.PortalGPI
                        mCurrentDevice = JsonConvert.DeserializeObject(Of SendAEQVirtualGPI)(oldHardwareService)
                    Case HardwareDeviceTypeEnum.BMCMUSBPIODevice
                        mCurrentDevice = JsonConvert.DeserializeObject(Of BmcmUsbPioDevice)(oldHardwareService)
                    Case HardwareDeviceTypeEnum.JoystickDevice
                        mCurrentDevice = JsonConvert.DeserializeObject(Of JoystickDevice)(oldHardwareService)
                    Case HardwareDeviceTypeEnum.KMTronicDevice
                        mCurrentDevice = JsonConvert.DeserializeObject(Of KMTronicDevice)(oldHardwareService)
                    Case HardwareDeviceTypeEnum.RS232KMDevice
                        mCurrentDevice = JsonConvert.DeserializeObject(Of RS232Device)(oldHardwareService)
                    Case HardwareDeviceTypeEnum.VirtualNetworkDevice
                        mCurrentDevice = JsonConvert.DeserializeObject(Of VirtualNetworkDevice)(oldHardwareService)
                    Case HardwareDeviceTypeEnum.XKeysDevice
                        mCurrentDevice = JsonConvert.DeserializeObject(Of XKeysDevice)(oldHardwareService)
                End Select
                ' This is a reference comparison: only a newly deserialised object replaces the
                ' failed device in the configuration list and in the selected node's Tag, so later
                ' selections use the restored object.
                If mCurrentDevice IsNot failedDevice Then
                    mCurrentConfig.Devices(mCurrentConfig.Devices.IndexOf(failedDevice)) = mCurrentDevice
                    tvwHardware.SelectedNode.Tag = mCurrentDevice
                End If
            Catch ex2 As Exception
                ' ignore any issues
            End Try

            ' The original exception is reported after the rollback attempt, whether or not the
            ' rollback succeeded.
            ReportError("loading the Preset", ex, False)
        End Try
    End Sub


End Class
