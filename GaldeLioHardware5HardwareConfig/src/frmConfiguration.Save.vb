' Part of the hardware configuration form: it turns the user's edits into changes on the selected
' device object and sends the whole configuration to the hardware service. Grid cell edits,
' description typing and menu actions set BeenEdited, which also marks mCurrentDevice as modified
' and enables OK. Changing the tree selection, or pressing OK, runs ApplyChangesToCurrent first.
' That method checks the form's controls for the current device's type, copies them into the
' device and refreshes its tree node. Save then passes mCurrentConfig to mServer, and
' HardwareEvents colours the line cells of the grid as line states arrive from the service.
Option Explicit On

Imports System.ServiceModel
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5


Partial Public Class frmConfiguration
    Inherits System.Windows.Forms.Form
    Implements IHardwareCallback

#Region "Private Methods"

    ''' <summary>
    ''' Builds a device node's caption from its description plus a suffix that depends on the device
    ''' type, then colours it by availability. For example, a COM port device "Relay" on COM3 that
    ''' is NotAvailable becomes red "Relay (COM3) (Missing)". Nodes whose Tag is not a DeviceBase
    ''' are left untouched.
    ''' </summary>
    Private Sub SetTreeNodeText(ByVal node As TreeNode)

        Dim device As DeviceBase = TryCast(node.Tag, DeviceBase)
        If device Is Nothing Then
            Exit Sub
        End If

        Dim Description As String = device.Description

        Select Case device.Type
            Case HardwareDeviceTypeEnum.COMPort
                Description &= " (" & CType(device, RS232Device).PortName & ")"
            Case HardwareDeviceTypeEnum.KMTronic
                Dim kmDevice As KMTronicDevice = CType(device, KMTronicDevice)
                If kmDevice.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.UDP Then
                    Description &= " (UDP: " & kmDevice.LanIPAddress & ")"
                Else
                    Description &= " (USB: " & kmDevice.PortName & ")"
                End If
            Case HardwareDeviceTypeEnum.K8055
                Description &= " (ID: " & CStr(device.DeviceHandle) & ")"
            Case HardwareDeviceTypeEnum.SendAEQVirtualGPI
                Description &= " (" & CType(device, SendAEQVirtualGPI).IPAddress & ")"
        End Select

        node.Text = Description

        ' Availability values not listed here leave the node's current colour in place.
        Select Case device.Availability
            Case AvailabilityEnum.Disabled
                node.ForeColor = Drawing.Color.Gray
            Case AvailabilityEnum.Enabled
                node.ForeColor = Drawing.Color.Black
            Case AvailabilityEnum.NotAvailable
                node.ForeColor = Drawing.Color.Red
                node.Text &= " (Missing)"
        End Select

    End Sub

    ''' <summary>
    ''' The dirty flag for the form; setting it updates the title asterisk, the current device's
    ''' Modified flag and the OK button together.
    ''' </summary>
    Public Property BeenEdited() As Boolean
        Get
            Return mEdited
        End Get
        Set(ByVal value As Boolean)
            If value <> mEdited Then

                ' While _ChangingDevice is set, any change to the flag is ignored, so populating
                ' controls for a newly selected device cannot mark it as edited.
                If _ChangingDevice Then
                    Exit Property
                End If

                mEdited = value
                Text = My.Application.Info.Title
                If mEdited Then
                    Text &= " *"
                End If

                If mCurrentDevice IsNot Nothing Then
                    mCurrentDevice.Modified = mEdited
                End If
                cmdOK.Enabled = mEdited

            End If
        End Set
    End Property

    Private Sub txtEdit_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtEdit.KeyUp
        Select Case e.KeyCode
            Case Keys.Return
                ShowEditControl(False, True)
            Case Keys.Escape
                ShowEditControl(False, False)
        End Select
    End Sub

    ''' <summary>
    ''' Shows or closes the floating text box used to edit grid cells. When shown, it is placed over
    ''' the selection's top-left corner and filled with that cell's text. When closed with
    ''' bApplyEdit, the text goes into every selected cell, but only if it differs from the text it
    ''' started with.
    ''' </summary>
    Private Sub ShowEditControl(ByRef bShow As Boolean, ByRef bApplyEdit As Boolean)


        EnterMethod()
        If bShow Then
            ' The smallest row and the smallest column are found separately, so together they give
            ' the top-left corner of the selection's bounding box.
            Dim iLowestRow As Integer = Integer.MaxValue
            Dim iLowestCol As Integer = Integer.MaxValue
            If grdMain.SelectedCells.Count > 0 Then
                For Each cell As DataGridViewCell In grdMain.SelectedCells
                    If cell.RowIndex < iLowestRow Then iLowestRow = cell.RowIndex
                    If cell.ColumnIndex < iLowestCol Then iLowestCol = cell.ColumnIndex
                Next
                'Derived from hacks of http://stackoverflow.com/questions/8358311/datagridview-how-to-set-the-exact-location-and-size-of-the-inline-editor
                Dim rcColumn As Rectangle = grdMain.GetColumnDisplayRectangle(iLowestCol, True)
                Dim rcRow As Rectangle = grdMain.GetRowDisplayRectangle(iLowestRow, True)
                Dim rcCell As Rectangle = grdMain.GetCellDisplayRectangle(iLowestCol, iLowestRow, True)
                ' The cell rectangle is built in grid coordinates, moved to screen coordinates,
                ' and then into this form's client coordinates below, so the text box lies exactly
                ' over the cell.
                Dim rcTrueScreenCoordinates As Rectangle = grdMain.RectangleToScreen(New Rectangle(rcColumn.Left, rcRow.Top, rcCell.Width, rcCell.Height))
                With txtEdit
                    .Size = rcCell.Size
                    .Left = PointToClient(New Point(rcTrueScreenCoordinates.X, rcTrueScreenCoordinates.Y)).X
                    .Top = PointToClient(New Point(rcTrueScreenCoordinates.X, rcTrueScreenCoordinates.Y)).Y
                    .Text = grdMain.Rows(iLowestRow).Cells(iLowestCol).Value & ""  'force string
                    .Visible = True
                    ' The starting text is kept in Tag so that closing can tell whether anything
                    ' was actually changed.
                    .Tag = .Text
                    .Focus()
                End With
                ' Selecting the text is posted for later, so it runs after focus handling has
                ' finished and the selection is not lost.
                BeginInvoke(Sub() txtEdit.SelectAll())
            End If
        Else
            If bApplyEdit Then
                ' String.Compare is case-sensitive, so changing only the letter case still counts
                ' as an edit.
                If String.Compare(CStr(txtEdit.Tag), txtEdit.Text) <> 0 Then
                    ' For example, with three description cells selected and "Door" typed, all
                    ' three cells become "Door".
                    For Each cell As DataGridViewCell In grdMain.SelectedCells
                        cell.Value = txtEdit.Text
                    Next
                    BeenEdited = True
                    If mCurrentDevice IsNot Nothing Then
                        mCurrentDevice.Modified = True
                    End If
                End If
            End If
            txtEdit.Visible = False
            txtEdit.Text = ""
            ' Focus goes back to the grid so keyboard navigation continues from the edited cells.
            grdMain.Focus()
        End If
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Returns the colour chosen in the dialog, or Color.Empty if the user cancels; callers must
    ''' treat Empty as "no change". The dialog starts on currentColor only when one is set.
    ''' </summary>
    Private Function GetColour(ByRef currentColor As Color) As Color
        Using dlgColour As New ColorDialog()
            dlgColour.FullOpen = True
            dlgColour.SolidColorOnly = True
            If Not currentColor.Equals(Color.Empty) Then
                dlgColour.Color = currentColor
            End If
            If dlgColour.ShowDialog(Me) = DialogResult.OK Then
                Return dlgColour.Color
            End If
            Return Color.Empty
        End Using
    End Function

    Private Sub txtEdit_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEdit.LostFocus
        ' While the grid scrolls, losing focus does not commit or hide the editor. Nor does it
        ' once Return or Escape has closed the editor (Mono reports the loss after that).
        If Not mGridScroll AndAlso txtEdit.Visible Then
            ShowEditControl(False, True)
        End If
    End Sub

    Private Sub mnuAppendLineIndices_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAppendLineIndices.Click
        Dim Modified As Boolean = False
        For Each cell As DataGridViewCell In grdMain.SelectedCells
            If cell.ColumnIndex = ColumnDescription Then
                ' The + is evaluated before the &, so this appends the 1-based row number; for
                ' example "Input" in row index 2 becomes "Input 3".
                cell.Value &= " " & cell.RowIndex + 1
                Modified = True
            End If
        Next
        ' The flag is only set when at least one description cell was changed, and never cleared.
        If Modified Then BeenEdited = True
    End Sub

    ''' <summary>
    ''' When there are unsaved edits, they are applied before the selection moves. If validation
    ''' fails, the selection change is cancelled and the user stays on the device with the error
    ''' shown.
    ''' </summary>
    Private Sub tvwHardware_BeforeSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvwHardware.BeforeSelect
        If BeenEdited Then
            e.Cancel = Not ApplyChangesToCurrent() 'Dont allow the change
        End If
    End Sub

    ''' <summary>
    ''' Checks the controls for the current device and copies their values into it, returning True
    ''' on success. It returns True when no device is selected or the device is not Enabled. On
    ''' failure, lblError shows the reason and focus moves to the control at fault.
    ''' </summary>
    Private Function ApplyChangesToCurrent() As Boolean

        Dim bRet As Boolean = True

        If mCurrentDevice Is Nothing Then
            lblError.Visible = False
        Else

            ' Shared error reporter: it puts the message into the label's Text and Tag, shows the
            ' label, and focuses the given control when one is passed.
            Dim fnError As Action(Of String, Control) = Sub(message As String, controlToFocus As Control)

                                                            lblError.Text = message
                                                            lblError.Tag = message
                                                            lblError.Visible = True
                                                            If controlToFocus IsNot Nothing Then controlToFocus.Focus()


                                                        End Sub

            If String.IsNullOrWhiteSpace(txtDeviceDesc.Text) Then
                fnError("You must enter a description for this device.", txtDeviceDesc)
                bRet = False
            Else

                Dim desc As String = txtDeviceDesc.Text

                ' The description and the grid's line data are written before any type-specific
                ' check, so they stay on the device even when a later check fails.
                mCurrentDevice.Description = desc

                ' Grid row i is taken as device line i, so the grid must have no more rows than
                ' the device has lines.
                For i As Integer = 0 To grdMain.Rows.Count - 1
                    Dim deviceLine As Line = mCurrentDevice.Lines.Item(i)
                    ' Concatenating with "" turns an empty cell into "", so only a cell holding
                    ' exactly "Y" makes the line active low.
                    deviceLine.ActiveLow = grdMain.Rows(i).Cells(ColumnActiveLow).Value & "" = "Y"
                    ' The line colour is stored as the ARGB integer of the colour cell's
                    ' background, not of its value.
                    deviceLine.Color = grdMain.Rows(i).Cells(ColumnColor).Style.BackColor.ToArgb
                    deviceLine.Description = grdMain.Rows(i).Cells(ColumnDescription).Value & ""

                Next

                ' Type-specific settings are validated and applied only for Enabled devices; other
                ' devices keep just the description and line changes above.
                If mCurrentDevice.Availability = AvailabilityEnum.Enabled Then '1 - Apply the other controls pertaining to configured devices.
                    If mCurrentDevice.Type = HardwareDeviceTypeEnum.VirtualNetworkDevice Then


                        Dim VNDdev As VirtualNetworkDevice = CType(mCurrentDevice, VirtualNetworkDevice)

                        If chkListenTCPEnabled.Checked Then

                            ' Val reads the leading number in the text, so blank or non-numeric
                            ' text gives 0, which passes this range check.
                            If Val(txtListenTCPPort.Text) < 0 Or Val(txtListenTCPPort.Text) > 65535 Then
                                fnError(String.Format("The value entered for TCP listen port is not within the allowed range of {0}-{1}.", 0, 65535), txtListenTCPPort)
                                bRet = False
                                ' Exit Function returns the function's own default value, False,
                                ' so every early exit reports failure whatever bRet holds.
                                Exit Function
                            End If

                            Try

                                CheckTcpPortIsAvailable(mCurrentDevice.DeviceReference, CInt(Val(txtListenTCPPort.Text)))

                            Catch ex As Exception
                                fnError(ex.Message, txtListenTCPPort)
                                bRet = False
                                Exit Function
                            End Try

                        End If

                        If chkListenUDPEnabled.Checked Then

                            If Val(txtListenUDPPort.Text) < 0 Or Val(txtListenUDPPort.Text) > 65535 Then
                                fnError(String.Format("The value entered for UDP listen port is not within the allowed range of {0}-{1}.", 0, 65535), txtListenUDPPort)
                                bRet = False
                                Exit Function
                            End If

                            Try

                                CheckUdpPortIsAvailable(mCurrentDevice.DeviceReference, CInt(Val(txtListenUDPPort.Text)))

                            Catch ex As Exception
                                fnError(ex.Message, txtListenUDPPort)
                                bRet = False
                                Exit Function
                            End Try

                        End If

                        If chkConnectTCP.Checked Then

                            Dim ip As System.Net.IPAddress = Nothing
                            If Not System.Net.IPAddress.TryParse(txtConnectTCPIPAddress.Text, ip) Then
                                fnError("The Connect TCP IP address entered could not be parsed.", Nothing)
                                txtConnectTCPIPAddress.Focus()
                                bRet = False
                                Exit Function
                            End If

                        End If

                        If chkSendUDP.Checked Then

                            Dim ip As System.Net.IPAddress = Nothing
                            If Not System.Net.IPAddress.TryParse(txtConnectUDPIPAddress.Text, ip) Then
                                fnError("The Send UDP IP address entered could not be parsed.", Nothing)
                                txtConnectUDPIPAddress.Focus()
                                bRet = False
                                Exit Function
                            End If

                        End If

                        If chkListenTCPEnabled.Checked AndAlso chkListenUDPEnabled.Checked Then

                            ' Equal numbers are rejected even though the two ports use different
                            ' protocols.
                            If Val(txtListenTCPPort.Text) = Val(txtListenUDPPort.Text) Then
                                fnError("The TCP listen port and the UDP listen port cannot be the same.", Nothing)
                                bRet = False
                                Exit Function

                            End If
                        End If

                        ' Collects every other virtual network device in the configuration, so
                        ' that its listen ports can be compared with this form's values.
                        Dim otherPorts = From dev As DeviceBase In mCurrentConfig.Devices Where dev.Type = HardwareDeviceTypeEnum.VirtualNetworkDevice _
                                                                                              AndAlso dev.DeviceReference <> mCurrentDevice.DeviceReference

                        If otherPorts.Count <> 0 Then

                            For Each vndev As VirtualNetworkDevice In otherPorts
                                ' Each other device's enabled listen port is compared with the
                                ' text in this form's field, whether or not this device's own
                                ' listen box is ticked.
                                If vndev.TcpListenEnabled AndAlso vndev.TcpListenPort = Val(txtListenTCPPort.Text) Then
                                    fnError($"TCP port {Val(txtListenTCPPort.Text)} is already in use by device '{vndev.Description}'.", Nothing)
                                    bRet = False
                                    Exit Function
                                End If

                                If vndev.UdpListenEnabled AndAlso vndev.UdpListenPort = Val(txtListenUDPPort.Text) Then
                                    fnError($"UDP port {Val(txtListenUDPPort.Text)} is already in use by device '{vndev.Description}'.", Nothing)
                                    bRet = False
                                    Exit Function
                                End If

                            Next

                        End If

                        If chkVNDUseComPort.Checked Then
                            Dim comUser As DeviceBase = GetDeviceUsingComPort(CStr(cboVNDComPort.SelectedItem))
                            If comUser IsNot Nothing Then
                                fnError(String.Format("The COM Port {0} is already in use by '{1}'.", cboVNDComPort.SelectedItem, comUser.Description), cboVNDComPort)
                                bRet = False
                                Exit Function
                            End If

                        End If

                        ' A blank COM settings field is filled with the default first, so both the
                        ' control and the stored ComPortSettings get it.
                        If String.IsNullOrWhiteSpace(txtVNDComPortSettings.Text) Then txtVNDComPortSettings.Text = "9600,8,0,1"

                        ' Only in Normal match mode must both expressions contain {0}, the place
                        ' where the line number goes.
                        If VNDdev.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Normal Then

                            If Not txtLineOnExpression.Text.Contains("{0}") Then
                                fnError("The Line on expression must contain the text {0} as the placeholder for the line number.", txtLineOnExpression)
                                bRet = False
                                Exit Function
                            End If

                            If Not txtLineOffExpression.Text.Contains("{0}") Then
                                fnError("The Line off expression must contain the text {0} as the placeholder for the line number.", txtLineOffExpression)
                                bRet = False
                                Exit Function
                            End If

                        End If

                        ' All settings are copied at once, and only after every check above has
                        ' passed, so a failed check leaves them unchanged on the device.
                        With VNDdev
                            .TcpListenEnabled = chkListenTCPEnabled.Checked
                            .TcpListenPort = CInt(Val(txtListenTCPPort.Text))
                            .UdpListenEnabled = chkListenUDPEnabled.Checked
                            .UdpListenPort = CInt(Val(txtListenUDPPort.Text))
                            .TcpConnectEnabled = chkConnectTCP.Checked
                            .TcpConnectAddress = txtConnectTCPIPAddress.Text
                            .TcpConnectPort = CInt(Val(txtConnectTCPPort.Text))
                            .TcpConnectKeepConnected = chkKeepConnected.Checked
                            .UdpSendEnabled = chkSendUDP.Checked
                            .UdpSendAddress = txtConnectUDPIPAddress.Text
                            .UdpSendPort = CInt(Val(txtConnectUDPPort.Text))
                            .OnExpression = txtLineOnExpression.Text
                            .OffExpression = txtLineOffExpression.Text
                            .Terminator = txtVNDTerminator.Text
                            .SendCommandOnConnect = chkVNDSendOnConnect.Checked
                            .OnConnectCommand = txtVNDSendOnConnect.Text
                            .UseComPort = chkVNDUseComPort.Checked
                            .ComPort = CStr(cboVNDComPort.SelectedItem)
                            .ComPortSettings = txtVNDComPortSettings.Text
                        End With

                    ElseIf mCurrentDevice.Type = HardwareDeviceTypeEnum.COMPort Then

                        Try

                            Dim devExistingComPort As DeviceBase = GetDeviceUsingComPort(CStr(cboRS232SerialPort.SelectedItem))

                            If devExistingComPort IsNot Nothing Then
                                fnError(String.Format("The COM Port {0} is already in use by '{1}'.", cboRS232SerialPort.SelectedItem, devExistingComPort.Description), cboRS232SerialPort)
                                bRet = False
                                Exit Function
                            End If

                            CType(mCurrentDevice, RS232Device).PortName = CStr(cboRS232SerialPort.SelectedItem)


                        Catch ex As Exception
                            bRet = False
                            Exit Function
                        End Try

                    ElseIf mCurrentDevice.Type = HardwareDeviceTypeEnum.BMCM_USBPIO Then


                        TryCast(mCurrentDevice, BmcmUsbPioDevice).DeviceIdOrSerial = txtBMCMDeviceIdOrSerial.Text

                    ElseIf mCurrentDevice.Type = HardwareDeviceTypeEnum.SendAEQVirtualGPI Then


                        Dim dev As SendAEQVirtualGPI = TryCast(mCurrentDevice, SendAEQVirtualGPI)
                        Dim ip As System.Net.IPAddress = Nothing
                        If Not System.Net.IPAddress.TryParse(txtAeqGpoIpAddress.Text, ip) Then
                            fnError($"The IP Address for AEQ GPO device '{dev.Description}' could not be parsed.", txtAeqGpoIpAddress)
                            bRet = False
                            Exit Function
                        End If

                        dev.IPAddress = txtAeqGpoIpAddress.Text

                    ElseIf mCurrentDevice.Type = HardwareDeviceTypeEnum.KMTronic Then

                        Dim dev As KMTronicDevice = CType(mCurrentDevice, KMTronicDevice)

                        ' The check follows the device's stored connection type, while the type
                        ' saved below is taken from the option buttons.
                        If dev.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.USB Then

                            If String.IsNullOrWhiteSpace(CStr(cboKMTronicSerialPort.SelectedItem)) Then
                                fnError("The COM Port is not valid.", cboKMTronicSerialPort)
                                bRet = False
                                Exit Function
                            End If

                            Dim KMexistingComPort As DeviceBase = GetDeviceUsingComPort(CStr(cboKMTronicSerialPort.SelectedItem))

                            If KMexistingComPort IsNot Nothing Then
                                fnError(String.Format("The COM Port {0} is already in use by '{1}'.", cboKMTronicSerialPort.SelectedItem, KMexistingComPort.Description), cboKMTronicSerialPort)
                                bRet = False
                                Exit Function
                            End If

                            dev.PortName = CStr(cboKMTronicSerialPort.SelectedItem)

                        Else
                            Dim ip As System.Net.IPAddress = Nothing

                            If Not System.Net.IPAddress.TryParse(txtKMUDPaddress.Text, ip) Then
                                fnError($"'{txtKMUDPaddress.Text}' is not a valid IP Address for the KMTronic device.", txtKMUDPaddress)
                                bRet = False
                                Exit Function
                            End If

                            If Val(txtKMUDPSourcePort.Text) < 0 OrElse Val(txtKMUDPSourcePort.Text) > 65535 Then
                                fnError($"KMTronic Source Port is outside the valid range of {0} and {65535}.", txtKMUDPSourcePort)
                                bRet = False
                                Exit Function
                            End If

                            If Val(txtKMUDPDestinationPort.Text) < 0 OrElse Val(txtKMUDPDestinationPort.Text) > 65535 Then
                                fnError($"KMTronic Destination Port is outside the valid range of {0} and {65535}.", txtKMUDPDestinationPort)
                                bRet = False
                                Exit Function
                            End If

                        End If

                        ' The port name and the IP address are both stored whatever the mode, so
                        ' switching modes later keeps the other mode's settings.
                        dev.PortName = cboKMTronicSerialPort.Text
                        dev.LanIPAddress = txtKMUDPaddress.Text
                        ' Like the checks above, this reads the text with Val, so an empty or
                        ' non-numeric field gives 0.
                        dev.LanUdpDestinationPort = CInt(Val(txtKMUDPDestinationPort.Text))
                        dev.LanUdpSourcePort = CInt(Val(txtKMUDPSourcePort.Text))

                        dev.KMTronicDeviceType = If(optKMUDP.Checked, KMTronicDevice.DeviceTypeEnum.UDP, KMTronicDevice.DeviceTypeEnum.USB)

                    End If

                    ' The tree caption is rebuilt, so a new description or port shows at once.
                    If tvwHardware.SelectedNode IsNot Nothing Then
                        SetTreeNodeText(tvwHardware.SelectedNode)
                    End If

                    mCurrentDevice.Modified = True

                    lblError.Visible = False

                Else
                    bRet = True
                End If


            End If
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Applies the current device's edits, then sends the whole configuration to the service. OK,
    ''' Refresh and Close are disabled and a wait cursor is shown during the call. It returns True
    ''' only when the service call succeeds.
    ''' </summary>
    Private Function Save() As Boolean

        EnterMethod()

        If Not ApplyChangesToCurrent() Then
            Return False
        End If

        cmdOK.Enabled = False
        cmdRefresh.Enabled = False
        cmdClose.Enabled = False
        lblSaving.Visible = True
        ' Invalidate asks for the "saving" label to be repainted before the service call, which
        ' blocks this thread.
        lblSaving.Invalidate()

        Cursor = Cursors.WaitCursor

        Dim bRet As Boolean
        Try
            ' The entire mCurrentConfig is sent, not just the current device, so changes applied
            ' earlier to other devices are saved as well.
            mServer.SetHardwareConfig(mCurrentConfig)
            Text = "Hardware Configuration"
            bRet = True
            lblSaving.Visible = False
            MsgBox("The hardware configuration has been updated.", MsgBoxStyle.Information, My.Application.Info.Title)
        Catch ex As Exception
            bRet = False
            lblSaving.Visible = False
            ' A failure is both reported to the user and written to the debug log, and the form
            ' stays open with the edits kept.
            ReportError(" updating the hardware configuration ", ex, False)
            Append(ex.Message, DebugMode.Normal, DebugIndent.None)
        End Try
        ' The edited flag is cleared only after a save, so OK stays disabled until the next edit;
        ' after a failure it is enabled again to retry. Refresh and Close are enabled either way.
        If bRet Then BeenEdited = False
        cmdOK.Enabled = BeenEdited
        cmdRefresh.Enabled = True
        cmdClose.Enabled = True
        Cursor = Cursors.Default

        ExitMethod()
        Return bRet

    End Function


    ''' <summary>
    ''' Validates first, then asks for confirmation with No as the default button. Save applies the
    ''' changes again before sending, and the dialog closes with OK only when the save succeeds.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        If ApplyChangesToCurrent() Then

            Dim iResult = MsgBox("Overwrite existing hardware configuration with these changes ?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, My.Application.Info.Title)

            If iResult <> vbYes Then
                Exit Sub
            End If

            If Save() Then
                DialogResult = DialogResult.OK
            End If

        End If
    End Sub

    Private Sub txtDeviceDesc_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDeviceDesc.GotFocus
        ' Posted for later so the selection happens after focus and mouse handling, which would
        ' otherwise clear it.
        BeginInvoke(Sub() txtDeviceDesc.SelectAll())
    End Sub

    Private Sub txtDeviceDesc_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtDeviceDesc.KeyUp
        If e.KeyCode = Keys.Enter Then
            ' Enter shows the raw description on the node and on the checkbox at once; the type
            ' suffix and availability colour are added later by SetTreeNodeText when the changes
            ' are applied.
            tvwHardware.SelectedNode.Text = txtDeviceDesc.Text
            chkEnabled.Text = "Enable this device (" & txtDeviceDesc.Text & ")"
        End If
    End Sub

    Private Sub txtDeviceDesc_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDeviceDesc.TextChanged
        ' mbLoading prevents the flag from being set while the form fills the text box itself.
        If mbLoading Then
            Exit Sub
        End If

        BeenEdited = True
        If mCurrentDevice IsNot Nothing Then
            mCurrentDevice.Modified = True
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

#End Region


#Region "IHardwareCallback"

    ''' <summary>
    ''' Service callback with line state changes. Only events for mLocalDevice's DeviceReference are
    ''' used, and DeviceLineIndex is taken as the grid row. An Active line turns the cell green and
    ''' an Inactive line light grey. Other states leave the cell's colour as it is.
    ''' </summary>
    Public Sub HardwareEvents(ByVal ClientKey As String, ByVal Events As List(Of GaldeLio.HardwareServiceCore5.HardwareEvent)) Implements GaldeLio.HardwareServiceCore5.IHardwareCallback.HardwareEvents

        If mLocalDevice Is Nothing Then Exit Sub
        ' ToArray iterates over a copied array rather than the passed list itself.
        For Each hWreceivedEvent In Events.ToArray
            If hWreceivedEvent.ServiceDeviceIndex = mLocalDevice.DeviceReference Then

                Dim updatedColor As Color = Drawing.Color.Empty
                Select Case hWreceivedEvent.NewState
                    Case GaldeLio.HardwareServiceCore5.HardwareLineStateEnum.Active
                        updatedColor = Color.Green
                    Case GaldeLio.HardwareServiceCore5.HardwareLineStateEnum.Inactive
                        updatedColor = Color.LightGray
                    Case GaldeLio.HardwareServiceCore5.HardwareLineStateEnum.Unknown
                    Case GaldeLio.HardwareServiceCore5.HardwareLineStateEnum.NotConfigured
                    Case GaldeLio.HardwareServiceCore5.HardwareLineStateEnum.NotSet
                End Select

                If Not updatedColor.Equals(Drawing.Color.Empty) Then 'i.e. if a value has been assigned in the above Select Case.
                    ' The selection colour is set as well, so the state stays visible while the
                    ' cell is selected.
                    Me.grdMain.Rows(hWreceivedEvent.DeviceLineIndex).Cells(ColumnLine).Style.BackColor = updatedColor
                    Me.grdMain.Rows(hWreceivedEvent.DeviceLineIndex).Cells(ColumnLine).Style.SelectionBackColor = updatedColor
                End If
            End If
        Next hWreceivedEvent
    End Sub

    ''' <summary>
    ''' Service shutdown notice; the form does nothing in response.
    ''' </summary>
    Public Sub ServiceTerminating() Implements GaldeLio.HardwareServiceCore5.IHardwareCallback.ServiceTerminating

    End Sub

#End Region

End Class
