Partial Class frmConfiguration
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfiguration))
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.grdMain = New System.Windows.Forms.DataGridView()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.lblActiveLowDesc = New System.Windows.Forms.Label()
        Me.tvwHardware = New System.Windows.Forms.TreeView()
        Me.cmdRefresh = New System.Windows.Forms.Button()
        Me.cmdPatchBay = New System.Windows.Forms.Button()
        Me.lblQuerying = New System.Windows.Forms.Label()
        Me.tmrQueryHardware = New System.Windows.Forms.Timer(Me.components)
        Me.fraConfig = New System.Windows.Forms.GroupBox()
        Me.cmdDAQInfo = New System.Windows.Forms.Button()
        Me.lblNoDeviceSelected = New System.Windows.Forms.Label()
        Me.lblDeviceName = New System.Windows.Forms.Label()
        Me.txtDeviceDesc = New System.Windows.Forms.TextBox()
        Me.chkEnabled = New System.Windows.Forms.CheckBox()
        Me.txtEdit = New System.Windows.Forms.TextBox()
        Me.cmsGrid = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAppend = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAppendLineIndices = New System.Windows.Forms.ToolStripMenuItem()
        Me.tipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkKeepConnected = New System.Windows.Forms.CheckBox()
        Me.txtLineOffExpression = New System.Windows.Forms.TextBox()
        Me.txtLineOnExpression = New System.Windows.Forms.TextBox()
        Me.chkListenTCPEnabled = New System.Windows.Forms.CheckBox()
        Me.chkListenUDPEnabled = New System.Windows.Forms.CheckBox()
        Me.chkConnectTCP = New System.Windows.Forms.CheckBox()
        Me.chkSendUDP = New System.Windows.Forms.CheckBox()
        Me.cmdEditTerminator = New System.Windows.Forms.Button()
        Me.cmdVNDEditSendOnConnect = New System.Windows.Forms.Button()
        Me.cmdTerminatorInfo = New System.Windows.Forms.Button()
        Me.txtVNDComPortSettings = New System.Windows.Forms.TextBox()
        Me.lblSaving = New System.Windows.Forms.Label()
        Me.pnlNetworkDevice = New System.Windows.Forms.Panel()
        Me.lblVNDComPortSettings = New System.Windows.Forms.Label()
        Me.cboVNDComPort = New System.Windows.Forms.ComboBox()
        Me.chkVNDUseComPort = New System.Windows.Forms.CheckBox()
        Me.txtVNDSendOnConnect = New System.Windows.Forms.TextBox()
        Me.chkVNDSendOnConnect = New System.Windows.Forms.CheckBox()
        Me.txtVNDTerminator = New System.Windows.Forms.TextBox()
        Me.lblCommandTerminator = New System.Windows.Forms.Label()
        Me.lblTextMatchAdvancedInfo = New System.Windows.Forms.Label()
        Me.lblTextMatchSingleInfo = New System.Windows.Forms.Label()
        Me.optTextMatchAdvanced = New System.Windows.Forms.RadioButton()
        Me.optTextMatchSingle = New System.Windows.Forms.RadioButton()
        Me.lblTextMatchMode = New System.Windows.Forms.Label()
        Me.lblOutputsOnly = New System.Windows.Forms.Label()
        Me.lblInputsOnly = New System.Windows.Forms.Label()
        Me.txtConnectUDPPort = New System.Windows.Forms.TextBox()
        Me.txtConnectUDPIPAddress = New System.Windows.Forms.TextBox()
        Me.lblConnectTcpPort = New System.Windows.Forms.Label()
        Me.txtConnectTCPPort = New System.Windows.Forms.TextBox()
        Me.lblSendUdpPort = New System.Windows.Forms.Label()
        Me.lblLineOffExpression = New System.Windows.Forms.Label()
        Me.lblLineOnExpression = New System.Windows.Forms.Label()
        Me.txtConnectTCPIPAddress = New System.Windows.Forms.TextBox()
        Me.txtListenUDPPort = New System.Windows.Forms.TextBox()
        Me.txtListenTCPPort = New System.Windows.Forms.TextBox()
        Me.lblCommunicationMode = New System.Windows.Forms.Label()
        Me.cmsDevice = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAddNetworkDevice = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddRS232Device = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddKMTronicDevice = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddSendAEQGPODevice = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddReceiveAEQGPIDevice = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRemoveDevice = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblError = New System.Windows.Forms.Label()
        Me.pnlBMCMUSBPIODevice = New System.Windows.Forms.Panel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtBMCMDeviceIdOrSerial = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmsDeleteDevice = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDeleteDevice = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlKMTronicDevice = New System.Windows.Forms.Panel()
        Me.pnlKMUDP = New System.Windows.Forms.Panel()
        Me.txtKMUDPDestinationPort = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtKMUDPSourcePort = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtKMUDPaddress = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.pnlKMUSB = New System.Windows.Forms.Panel()
        Me.cboKMTronicSerialPort = New System.Windows.Forms.ComboBox()
        Me.lblKMTronicSerialPort = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.optKMUDP = New System.Windows.Forms.RadioButton()
        Me.optKMUSB = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tabConfigHidden = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.pnlRS232 = New System.Windows.Forms.Panel()
        Me.cboRS232SerialPort = New System.Windows.Forms.ComboBox()
        Me.lblRS232SerialPort = New System.Windows.Forms.Label()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.pnlBrSwitcher = New System.Windows.Forms.Panel()
        Me.lblBrSwitcherSerialNumber = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TabPage7 = New System.Windows.Forms.TabPage()
        Me.pnlAeqGpo = New System.Windows.Forms.Panel()
        Me.txtAeqGpoIpAddress = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.TabPage8 = New System.Windows.Forms.TabPage()
        Me.cmdLoadPreset = New System.Windows.Forms.Button()
        Me.cmdSavePreset = New System.Windows.Forms.Button()
        Me.lblLineConfig = New System.Windows.Forms.Label()
        CType(Me.grdMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraConfig.SuspendLayout()
        Me.cmsGrid.SuspendLayout()
        Me.pnlNetworkDevice.SuspendLayout()
        Me.cmsDevice.SuspendLayout()
        Me.pnlBMCMUSBPIODevice.SuspendLayout()
        Me.cmsDeleteDevice.SuspendLayout()
        Me.pnlKMTronicDevice.SuspendLayout()
        Me.pnlKMUDP.SuspendLayout()
        Me.pnlKMUSB.SuspendLayout()
        Me.tabConfigHidden.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.pnlRS232.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.pnlBrSwitcher.SuspendLayout()
        Me.TabPage7.SuspendLayout()
        Me.pnlAeqGpo.SuspendLayout()
        Me.SuspendLayout()
        '
        'imgIcons
        '
        Me.imgIcons.ImageStream = CType(resources.GetObject("imgIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imgIcons.Images.SetKeyName(0, "HardwareCard.gif")
        Me.imgIcons.Images.SetKeyName(1, "joystick.gif")
        Me.imgIcons.Images.SetKeyName(2, "folder.gif")
        Me.imgIcons.Images.SetKeyName(3, "Exclamation 16.ico")
        Me.imgIcons.Images.SetKeyName(4, "NetworkDevice.png")
        Me.imgIcons.Images.SetKeyName(5, "RS232-16x16.png")
        Me.imgIcons.Images.SetKeyName(6, "BMCM-USBPIO-16.png")
        Me.imgIcons.Images.SetKeyName(7, "KMTronic.gif")
        Me.imgIcons.Images.SetKeyName(8, "BrSwitcherv1-16.png")
        Me.imgIcons.Images.SetKeyName(9, "Aeq16px.png")
        Me.imgIcons.Images.SetKeyName(10, "XKeys16px.png")
        '
        'grdMain
        '
        Me.grdMain.AllowUserToAddRows = False
        Me.grdMain.AllowUserToDeleteRows = False
        Me.grdMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdMain.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdMain.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdMain.Location = New System.Drawing.Point(25, 99)
        Me.grdMain.MultiSelect = False
        Me.grdMain.Name = "grdMain"
        Me.grdMain.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.grdMain.Size = New System.Drawing.Size(501, 73)
        Me.grdMain.TabIndex = 1000
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Enabled = False
        Me.cmdOK.Location = New System.Drawing.Point(836, 784)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 4
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(917, 784)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 5
        Me.cmdClose.Text = "Cancel"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'lblActiveLowDesc
        '
        Me.lblActiveLowDesc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblActiveLowDesc.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblActiveLowDesc.Location = New System.Drawing.Point(25, 418)
        Me.lblActiveLowDesc.Name = "lblActiveLowDesc"
        Me.lblActiveLowDesc.Size = New System.Drawing.Size(501, 37)
        Me.lblActiveLowDesc.TabIndex = 6
        Me.lblActiveLowDesc.Text = "The ""L"" column is for ""Active Low"" - this allows you to flip the logic of the li" &
    "ne, i.e. when it is ON, it is registered as OFF."
        Me.lblActiveLowDesc.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tvwHardware
        '
        Me.tvwHardware.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tvwHardware.HideSelection = False
        Me.tvwHardware.ImageIndex = 0
        Me.tvwHardware.ImageList = Me.imgIcons
        Me.tvwHardware.Location = New System.Drawing.Point(5, 38)
        Me.tvwHardware.Name = "tvwHardware"
        Me.tvwHardware.SelectedImageIndex = 0
        Me.tvwHardware.Size = New System.Drawing.Size(285, 735)
        Me.tvwHardware.TabIndex = 2
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Enabled = False
        Me.cmdRefresh.Location = New System.Drawing.Point(5, 9)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(75, 23)
        Me.cmdRefresh.TabIndex = 0
        Me.cmdRefresh.Text = "&Refresh..."
        Me.tipMain.SetToolTip(Me.cmdRefresh, "Query the service for all hardware")
        Me.cmdRefresh.UseVisualStyleBackColor = True
        '
        'cmdPatchBay
        '
        Me.cmdPatchBay.Location = New System.Drawing.Point(86, 9)
        Me.cmdPatchBay.Name = "cmdPatchBay"
        Me.cmdPatchBay.Size = New System.Drawing.Size(85, 23)
        Me.cmdPatchBay.TabIndex = 1
        Me.cmdPatchBay.Text = "&Patch Bay..."
        Me.tipMain.SetToolTip(Me.cmdPatchBay, "Edit the links between device lines")
        Me.cmdPatchBay.UseVisualStyleBackColor = True
        '
        'lblQuerying
        '
        Me.lblQuerying.AutoSize = True
        Me.lblQuerying.Location = New System.Drawing.Point(177, 14)
        Me.lblQuerying.Name = "lblQuerying"
        Me.lblQuerying.Size = New System.Drawing.Size(101, 13)
        Me.lblQuerying.TabIndex = 1
        Me.lblQuerying.Text = "Querying Service..."
        Me.lblQuerying.Visible = False
        '
        'tmrQueryHardware
        '
        Me.tmrQueryHardware.Interval = 500
        '
        'fraConfig
        '
        Me.fraConfig.Anchor = CType(((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.fraConfig.Controls.Add(Me.cmdDAQInfo)
        Me.fraConfig.Controls.Add(Me.lblNoDeviceSelected)
        Me.fraConfig.Controls.Add(Me.lblDeviceName)
        Me.fraConfig.Controls.Add(Me.txtDeviceDesc)
        Me.fraConfig.Controls.Add(Me.lblLineConfig)
        Me.fraConfig.Controls.Add(Me.chkEnabled)
        Me.fraConfig.Controls.Add(Me.grdMain)
        Me.fraConfig.Controls.Add(Me.lblActiveLowDesc)
        Me.fraConfig.Location = New System.Drawing.Point(3, 3)
        Me.fraConfig.Name = "fraConfig"
        Me.fraConfig.Size = New System.Drawing.Size(550, 460)
        Me.fraConfig.TabIndex = 3
        Me.fraConfig.TabStop = False
        '
        'cmdDAQInfo
        '
        Me.cmdDAQInfo.Location = New System.Drawing.Point(451, 17)
        Me.cmdDAQInfo.Name = "cmdDAQInfo"
        Me.cmdDAQInfo.Size = New System.Drawing.Size(75, 23)
        Me.cmdDAQInfo.TabIndex = 3
        Me.cmdDAQInfo.Text = "Info..."
        Me.cmdDAQInfo.UseVisualStyleBackColor = True
        '
        'lblNoDeviceSelected
        '
        Me.lblNoDeviceSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblNoDeviceSelected.Location = New System.Drawing.Point(10, 199)
        Me.lblNoDeviceSelected.Name = "lblNoDeviceSelected"
        Me.lblNoDeviceSelected.Size = New System.Drawing.Size(528, 13)
        Me.lblNoDeviceSelected.TabIndex = 6
        Me.lblNoDeviceSelected.Text = "No device selected."
        Me.lblNoDeviceSelected.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDeviceName
        '
        Me.lblDeviceName.AutoSize = True
        Me.lblDeviceName.Location = New System.Drawing.Point(22, 30)
        Me.lblDeviceName.Name = "lblDeviceName"
        Me.lblDeviceName.Size = New System.Drawing.Size(99, 13)
        Me.lblDeviceName.TabIndex = 1
        Me.lblDeviceName.Text = "&Device Description:"
        '
        'txtDeviceDesc
        '
        Me.txtDeviceDesc.Location = New System.Drawing.Point(25, 46)
        Me.txtDeviceDesc.MaxLength = 50
        Me.txtDeviceDesc.Name = "txtDeviceDesc"
        Me.txtDeviceDesc.Size = New System.Drawing.Size(501, 21)
        Me.txtDeviceDesc.TabIndex = 2
        '
        'chkEnabled
        '
        Me.chkEnabled.AutoSize = True
        Me.chkEnabled.Location = New System.Drawing.Point(10, 1)
        Me.chkEnabled.Name = "chkEnabled"
        Me.chkEnabled.Size = New System.Drawing.Size(112, 17)
        Me.chkEnabled.TabIndex = 0
        Me.chkEnabled.Text = "&Enable this device"
        Me.chkEnabled.UseVisualStyleBackColor = True
        Me.chkEnabled.Visible = False
        '
        'txtEdit
        '
        Me.txtEdit.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtEdit.Location = New System.Drawing.Point(526, 14)
        Me.txtEdit.MaxLength = 50
        Me.txtEdit.Name = "txtEdit"
        Me.txtEdit.Size = New System.Drawing.Size(100, 21)
        Me.txtEdit.TabIndex = 15
        Me.txtEdit.Visible = False
        '
        'cmsGrid
        '
        Me.cmsGrid.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAppend})
        Me.cmsGrid.Name = "cmsGrid"
        Me.cmsGrid.Size = New System.Drawing.Size(117, 26)
        '
        'mnuAppend
        '
        Me.mnuAppend.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAppendLineIndices})
        Me.mnuAppend.Name = "mnuAppend"
        Me.mnuAppend.Size = New System.Drawing.Size(116, 22)
        Me.mnuAppend.Text = "Append"
        '
        'mnuAppendLineIndices
        '
        Me.mnuAppendLineIndices.Name = "mnuAppendLineIndices"
        Me.mnuAppendLineIndices.Size = New System.Drawing.Size(148, 22)
        Me.mnuAppendLineIndices.Text = "Line Numbers"
        '
        'chkKeepConnected
        '
        Me.chkKeepConnected.AutoSize = True
        Me.chkKeepConnected.Location = New System.Drawing.Point(404, 192)
        Me.chkKeepConnected.Name = "chkKeepConnected"
        Me.chkKeepConnected.Size = New System.Drawing.Size(103, 17)
        Me.chkKeepConnected.TabIndex = 15
        Me.chkKeepConnected.Text = "Keep connected"
        Me.tipMain.SetToolTip(Me.chkKeepConnected, "Maintain a connection to this address and port")
        Me.chkKeepConnected.UseVisualStyleBackColor = True
        '
        'txtLineOffExpression
        '
        Me.txtLineOffExpression.Location = New System.Drawing.Point(252, 312)
        Me.txtLineOffExpression.Name = "txtLineOffExpression"
        Me.txtLineOffExpression.Size = New System.Drawing.Size(212, 21)
        Me.txtLineOffExpression.TabIndex = 24
        Me.tipMain.SetToolTip(Me.txtLineOffExpression, "The expression to set a line state to off")
        '
        'txtLineOnExpression
        '
        Me.txtLineOnExpression.Location = New System.Drawing.Point(28, 312)
        Me.txtLineOnExpression.Name = "txtLineOnExpression"
        Me.txtLineOnExpression.Size = New System.Drawing.Size(212, 21)
        Me.txtLineOnExpression.TabIndex = 22
        Me.tipMain.SetToolTip(Me.txtLineOnExpression, "The expression to set a line state to on")
        '
        'chkListenTCPEnabled
        '
        Me.chkListenTCPEnabled.AutoSize = True
        Me.chkListenTCPEnabled.Location = New System.Drawing.Point(28, 150)
        Me.chkListenTCPEnabled.Name = "chkListenTCPEnabled"
        Me.chkListenTCPEnabled.Size = New System.Drawing.Size(118, 17)
        Me.chkListenTCPEnabled.TabIndex = 6
        Me.chkListenTCPEnabled.Text = "Listen on TCP port:"
        Me.tipMain.SetToolTip(Me.chkListenTCPEnabled, "Listen for incoming connections on a TCP port")
        Me.chkListenTCPEnabled.UseVisualStyleBackColor = True
        '
        'chkListenUDPEnabled
        '
        Me.chkListenUDPEnabled.AutoSize = True
        Me.chkListenUDPEnabled.Location = New System.Drawing.Point(252, 150)
        Me.chkListenUDPEnabled.Name = "chkListenUDPEnabled"
        Me.chkListenUDPEnabled.Size = New System.Drawing.Size(119, 17)
        Me.chkListenUDPEnabled.TabIndex = 8
        Me.chkListenUDPEnabled.Text = "Listen on UDP port:"
        Me.tipMain.SetToolTip(Me.chkListenUDPEnabled, "Listen for incoming connections on a UDP port (input lines only)")
        Me.chkListenUDPEnabled.UseVisualStyleBackColor = True
        '
        'chkConnectTCP
        '
        Me.chkConnectTCP.AutoSize = True
        Me.chkConnectTCP.Location = New System.Drawing.Point(28, 192)
        Me.chkConnectTCP.Name = "chkConnectTCP"
        Me.chkConnectTCP.Size = New System.Drawing.Size(122, 17)
        Me.chkConnectTCP.TabIndex = 11
        Me.chkConnectTCP.Text = "Connect via TCP to:"
        Me.tipMain.SetToolTip(Me.chkConnectTCP, "Connect to an address and port via TCP/IP")
        Me.chkConnectTCP.UseVisualStyleBackColor = True
        '
        'chkSendUDP
        '
        Me.chkSendUDP.AutoSize = True
        Me.chkSendUDP.Location = New System.Drawing.Point(28, 221)
        Me.chkSendUDP.Name = "chkSendUDP"
        Me.chkSendUDP.Size = New System.Drawing.Size(107, 17)
        Me.chkSendUDP.TabIndex = 16
        Me.chkSendUDP.Text = "Send via UDP to:"
        Me.tipMain.SetToolTip(Me.chkSendUDP, "Send to an IP address and port via UDP (output lines only)")
        Me.chkSendUDP.UseVisualStyleBackColor = True
        '
        'cmdEditTerminator
        '
        Me.cmdEditTerminator.Location = New System.Drawing.Point(252, 360)
        Me.cmdEditTerminator.Name = "cmdEditTerminator"
        Me.cmdEditTerminator.Size = New System.Drawing.Size(29, 23)
        Me.cmdEditTerminator.TabIndex = 27
        Me.cmdEditTerminator.Text = "..."
        Me.tipMain.SetToolTip(Me.cmdEditTerminator, "Insert Encoded Text")
        Me.cmdEditTerminator.UseVisualStyleBackColor = True
        '
        'cmdVNDEditSendOnConnect
        '
        Me.cmdVNDEditSendOnConnect.Location = New System.Drawing.Point(252, 417)
        Me.cmdVNDEditSendOnConnect.Name = "cmdVNDEditSendOnConnect"
        Me.cmdVNDEditSendOnConnect.Size = New System.Drawing.Size(29, 23)
        Me.cmdVNDEditSendOnConnect.TabIndex = 31
        Me.cmdVNDEditSendOnConnect.Text = "..."
        Me.tipMain.SetToolTip(Me.cmdVNDEditSendOnConnect, "Insert Encoded Text")
        Me.cmdVNDEditSendOnConnect.UseVisualStyleBackColor = True
        '
        'cmdTerminatorInfo
        '
        Me.cmdTerminatorInfo.Image = CType(resources.GetObject("cmdTerminatorInfo.Image"), System.Drawing.Image)
        Me.cmdTerminatorInfo.Location = New System.Drawing.Point(306, 360)
        Me.cmdTerminatorInfo.Name = "cmdTerminatorInfo"
        Me.cmdTerminatorInfo.Size = New System.Drawing.Size(29, 24)
        Me.cmdTerminatorInfo.TabIndex = 28
        Me.tipMain.SetToolTip(Me.cmdTerminatorInfo, "Info")
        Me.cmdTerminatorInfo.UseVisualStyleBackColor = True
        '
        'txtVNDComPortSettings
        '
        Me.txtVNDComPortSettings.Location = New System.Drawing.Point(344, 248)
        Me.txtVNDComPortSettings.Name = "txtVNDComPortSettings"
        Me.txtVNDComPortSettings.Size = New System.Drawing.Size(120, 21)
        Me.txtVNDComPortSettings.TabIndex = 35
        Me.tipMain.SetToolTip(Me.txtVNDComPortSettings, "Baud, data bits, parity, stop bits")
        '
        'lblSaving
        '
        Me.lblSaving.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblSaving.BackColor = System.Drawing.Color.LightSkyBlue
        Me.lblSaving.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSaving.Location = New System.Drawing.Point(5, 784)
        Me.lblSaving.Name = "lblSaving"
        Me.lblSaving.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblSaving.Size = New System.Drawing.Size(116, 23)
        Me.lblSaving.TabIndex = 16
        Me.lblSaving.Text = "Saving..."
        Me.lblSaving.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSaving.Visible = False
        '
        'pnlNetworkDevice
        '
        Me.pnlNetworkDevice.Controls.Add(Me.txtVNDComPortSettings)
        Me.pnlNetworkDevice.Controls.Add(Me.lblVNDComPortSettings)
        Me.pnlNetworkDevice.Controls.Add(Me.cboVNDComPort)
        Me.pnlNetworkDevice.Controls.Add(Me.chkVNDUseComPort)
        Me.pnlNetworkDevice.Controls.Add(Me.cmdTerminatorInfo)
        Me.pnlNetworkDevice.Controls.Add(Me.cmdVNDEditSendOnConnect)
        Me.pnlNetworkDevice.Controls.Add(Me.txtVNDSendOnConnect)
        Me.pnlNetworkDevice.Controls.Add(Me.chkVNDSendOnConnect)
        Me.pnlNetworkDevice.Controls.Add(Me.cmdEditTerminator)
        Me.pnlNetworkDevice.Controls.Add(Me.txtVNDTerminator)
        Me.pnlNetworkDevice.Controls.Add(Me.lblCommandTerminator)
        Me.pnlNetworkDevice.Controls.Add(Me.lblTextMatchAdvancedInfo)
        Me.pnlNetworkDevice.Controls.Add(Me.lblTextMatchSingleInfo)
        Me.pnlNetworkDevice.Controls.Add(Me.optTextMatchAdvanced)
        Me.pnlNetworkDevice.Controls.Add(Me.optTextMatchSingle)
        Me.pnlNetworkDevice.Controls.Add(Me.lblTextMatchMode)
        Me.pnlNetworkDevice.Controls.Add(Me.lblOutputsOnly)
        Me.pnlNetworkDevice.Controls.Add(Me.lblInputsOnly)
        Me.pnlNetworkDevice.Controls.Add(Me.txtConnectUDPPort)
        Me.pnlNetworkDevice.Controls.Add(Me.txtConnectUDPIPAddress)
        Me.pnlNetworkDevice.Controls.Add(Me.lblConnectTcpPort)
        Me.pnlNetworkDevice.Controls.Add(Me.txtConnectTCPPort)
        Me.pnlNetworkDevice.Controls.Add(Me.chkSendUDP)
        Me.pnlNetworkDevice.Controls.Add(Me.chkConnectTCP)
        Me.pnlNetworkDevice.Controls.Add(Me.chkListenUDPEnabled)
        Me.pnlNetworkDevice.Controls.Add(Me.chkListenTCPEnabled)
        Me.pnlNetworkDevice.Controls.Add(Me.lblSendUdpPort)
        Me.pnlNetworkDevice.Controls.Add(Me.chkKeepConnected)
        Me.pnlNetworkDevice.Controls.Add(Me.txtLineOffExpression)
        Me.pnlNetworkDevice.Controls.Add(Me.txtLineOnExpression)
        Me.pnlNetworkDevice.Controls.Add(Me.lblLineOffExpression)
        Me.pnlNetworkDevice.Controls.Add(Me.lblLineOnExpression)
        Me.pnlNetworkDevice.Controls.Add(Me.txtConnectTCPIPAddress)
        Me.pnlNetworkDevice.Controls.Add(Me.txtListenUDPPort)
        Me.pnlNetworkDevice.Controls.Add(Me.txtListenTCPPort)
        Me.pnlNetworkDevice.Controls.Add(Me.lblCommunicationMode)
        Me.pnlNetworkDevice.Location = New System.Drawing.Point(3, 3)
        Me.pnlNetworkDevice.Name = "pnlNetworkDevice"
        Me.pnlNetworkDevice.Size = New System.Drawing.Size(553, 448)
        Me.pnlNetworkDevice.TabIndex = 17
        Me.pnlNetworkDevice.Visible = False
        '
        'lblVNDComPortSettings
        '
        Me.lblVNDComPortSettings.AutoSize = True
        Me.lblVNDComPortSettings.Location = New System.Drawing.Point(295, 251)
        Me.lblVNDComPortSettings.Name = "lblVNDComPortSettings"
        Me.lblVNDComPortSettings.Size = New System.Drawing.Size(49, 13)
        Me.lblVNDComPortSettings.TabIndex = 34
        Me.lblVNDComPortSettings.Text = "settings:"
        '
        'cboVNDComPort
        '
        Me.cboVNDComPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboVNDComPort.FormattingEnabled = True
        Me.cboVNDComPort.Location = New System.Drawing.Point(154, 248)
        Me.cboVNDComPort.Name = "cboVNDComPort"
        Me.cboVNDComPort.Size = New System.Drawing.Size(135, 21)
        Me.cboVNDComPort.TabIndex = 33
        '
        'chkVNDUseComPort
        '
        Me.chkVNDUseComPort.AutoSize = True
        Me.chkVNDUseComPort.Location = New System.Drawing.Point(28, 250)
        Me.chkVNDUseComPort.Name = "chkVNDUseComPort"
        Me.chkVNDUseComPort.Size = New System.Drawing.Size(97, 17)
        Me.chkVNDUseComPort.TabIndex = 32
        Me.chkVNDUseComPort.Text = "Use COM port:"
        Me.chkVNDUseComPort.UseVisualStyleBackColor = True
        '
        'txtVNDSendOnConnect
        '
        Me.txtVNDSendOnConnect.Location = New System.Drawing.Point(46, 419)
        Me.txtVNDSendOnConnect.Name = "txtVNDSendOnConnect"
        Me.txtVNDSendOnConnect.Size = New System.Drawing.Size(194, 21)
        Me.txtVNDSendOnConnect.TabIndex = 30
        '
        'chkVNDSendOnConnect
        '
        Me.chkVNDSendOnConnect.AutoSize = True
        Me.chkVNDSendOnConnect.Location = New System.Drawing.Point(28, 400)
        Me.chkVNDSendOnConnect.Name = "chkVNDSendOnConnect"
        Me.chkVNDSendOnConnect.Size = New System.Drawing.Size(239, 17)
        Me.chkVNDSendOnConnect.TabIndex = 29
        Me.chkVNDSendOnConnect.Text = "Send command on TCP connected (in or out)"
        Me.chkVNDSendOnConnect.UseVisualStyleBackColor = True
        '
        'txtVNDTerminator
        '
        Me.txtVNDTerminator.Location = New System.Drawing.Point(28, 362)
        Me.txtVNDTerminator.Name = "txtVNDTerminator"
        Me.txtVNDTerminator.Size = New System.Drawing.Size(212, 21)
        Me.txtVNDTerminator.TabIndex = 26
        '
        'lblCommandTerminator
        '
        Me.lblCommandTerminator.AutoSize = True
        Me.lblCommandTerminator.Location = New System.Drawing.Point(25, 346)
        Me.lblCommandTerminator.Name = "lblCommandTerminator"
        Me.lblCommandTerminator.Size = New System.Drawing.Size(113, 13)
        Me.lblCommandTerminator.TabIndex = 25
        Me.lblCommandTerminator.Text = "Command Terminator:"
        '
        'lblTextMatchAdvancedInfo
        '
        Me.lblTextMatchAdvancedInfo.AutoSize = True
        Me.lblTextMatchAdvancedInfo.Location = New System.Drawing.Point(45, 115)
        Me.lblTextMatchAdvancedInfo.Name = "lblTextMatchAdvancedInfo"
        Me.lblTextMatchAdvancedInfo.Size = New System.Drawing.Size(261, 13)
        Me.lblTextMatchAdvancedInfo.TabIndex = 5
        Me.lblTextMatchAdvancedInfo.Text = "Each line is configured with its own on and off strings"
        '
        'lblTextMatchSingleInfo
        '
        Me.lblTextMatchSingleInfo.AutoSize = True
        Me.lblTextMatchSingleInfo.Location = New System.Drawing.Point(45, 75)
        Me.lblTextMatchSingleInfo.Name = "lblTextMatchSingleInfo"
        Me.lblTextMatchSingleInfo.Size = New System.Drawing.Size(197, 13)
        Me.lblTextMatchSingleInfo.TabIndex = 3
        Me.lblTextMatchSingleInfo.Text = "Line on expression / Line off expression"
        '
        'optTextMatchAdvanced
        '
        Me.optTextMatchAdvanced.AutoSize = True
        Me.optTextMatchAdvanced.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optTextMatchAdvanced.Location = New System.Drawing.Point(28, 95)
        Me.optTextMatchAdvanced.Name = "optTextMatchAdvanced"
        Me.optTextMatchAdvanced.Size = New System.Drawing.Size(165, 17)
        Me.optTextMatchAdvanced.TabIndex = 4
        Me.optTextMatchAdvanced.TabStop = True
        Me.optTextMatchAdvanced.Text = "Advanced Text Matching"
        Me.optTextMatchAdvanced.UseVisualStyleBackColor = True
        '
        'optTextMatchSingle
        '
        Me.optTextMatchSingle.AutoSize = True
        Me.optTextMatchSingle.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optTextMatchSingle.Location = New System.Drawing.Point(28, 55)
        Me.optTextMatchSingle.Name = "optTextMatchSingle"
        Me.optTextMatchSingle.Size = New System.Drawing.Size(119, 17)
        Me.optTextMatchSingle.TabIndex = 2
        Me.optTextMatchSingle.TabStop = True
        Me.optTextMatchSingle.Text = "Single Command"
        Me.optTextMatchSingle.UseVisualStyleBackColor = True
        '
        'lblTextMatchMode
        '
        Me.lblTextMatchMode.AutoSize = True
        Me.lblTextMatchMode.Location = New System.Drawing.Point(25, 34)
        Me.lblTextMatchMode.Name = "lblTextMatchMode"
        Me.lblTextMatchMode.Size = New System.Drawing.Size(87, 13)
        Me.lblTextMatchMode.TabIndex = 1
        Me.lblTextMatchMode.Text = "Command Mode:"
        '
        'lblOutputsOnly
        '
        Me.lblOutputsOnly.AutoSize = True
        Me.lblOutputsOnly.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblOutputsOnly.Location = New System.Drawing.Point(401, 222)
        Me.lblOutputsOnly.Name = "lblOutputsOnly"
        Me.lblOutputsOnly.Size = New System.Drawing.Size(62, 13)
        Me.lblOutputsOnly.TabIndex = 20
        Me.lblOutputsOnly.Text = "(Send only)"
        '
        'lblInputsOnly
        '
        Me.lblInputsOnly.AutoSize = True
        Me.lblInputsOnly.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblInputsOnly.Location = New System.Drawing.Point(427, 151)
        Me.lblInputsOnly.Name = "lblInputsOnly"
        Me.lblInputsOnly.Size = New System.Drawing.Size(76, 13)
        Me.lblInputsOnly.TabIndex = 10
        Me.lblInputsOnly.Text = "(Receive only)"
        '
        'txtConnectUDPPort
        '
        Me.txtConnectUDPPort.Location = New System.Drawing.Point(344, 219)
        Me.txtConnectUDPPort.MaxLength = 5
        Me.txtConnectUDPPort.Name = "txtConnectUDPPort"
        Me.txtConnectUDPPort.Size = New System.Drawing.Size(43, 21)
        Me.txtConnectUDPPort.TabIndex = 19
        '
        'txtConnectUDPIPAddress
        '
        Me.txtConnectUDPIPAddress.Location = New System.Drawing.Point(154, 219)
        Me.txtConnectUDPIPAddress.MaxLength = 15
        Me.txtConnectUDPIPAddress.Name = "txtConnectUDPIPAddress"
        Me.txtConnectUDPIPAddress.Size = New System.Drawing.Size(152, 21)
        Me.txtConnectUDPIPAddress.TabIndex = 17
        '
        'lblConnectTcpPort
        '
        Me.lblConnectTcpPort.AutoSize = True
        Me.lblConnectTcpPort.Location = New System.Drawing.Point(313, 193)
        Me.lblConnectTcpPort.Name = "lblConnectTcpPort"
        Me.lblConnectTcpPort.Size = New System.Drawing.Size(31, 13)
        Me.lblConnectTcpPort.TabIndex = 13
        Me.lblConnectTcpPort.Text = "port:"
        '
        'txtConnectTCPPort
        '
        Me.txtConnectTCPPort.Location = New System.Drawing.Point(344, 190)
        Me.txtConnectTCPPort.MaxLength = 5
        Me.txtConnectTCPPort.Name = "txtConnectTCPPort"
        Me.txtConnectTCPPort.Size = New System.Drawing.Size(43, 21)
        Me.txtConnectTCPPort.TabIndex = 14
        '
        'lblSendUdpPort
        '
        Me.lblSendUdpPort.AutoSize = True
        Me.lblSendUdpPort.Location = New System.Drawing.Point(313, 224)
        Me.lblSendUdpPort.Name = "lblSendUdpPort"
        Me.lblSendUdpPort.Size = New System.Drawing.Size(31, 13)
        Me.lblSendUdpPort.TabIndex = 18
        Me.lblSendUdpPort.Text = "port:"
        '
        'lblLineOffExpression
        '
        Me.lblLineOffExpression.AutoSize = True
        Me.lblLineOffExpression.Location = New System.Drawing.Point(249, 296)
        Me.lblLineOffExpression.Name = "lblLineOffExpression"
        Me.lblLineOffExpression.Size = New System.Drawing.Size(102, 13)
        Me.lblLineOffExpression.TabIndex = 23
        Me.lblLineOffExpression.Text = "Line off expression:"
        '
        'lblLineOnExpression
        '
        Me.lblLineOnExpression.AutoSize = True
        Me.lblLineOnExpression.Location = New System.Drawing.Point(25, 296)
        Me.lblLineOnExpression.Name = "lblLineOnExpression"
        Me.lblLineOnExpression.Size = New System.Drawing.Size(100, 13)
        Me.lblLineOnExpression.TabIndex = 21
        Me.lblLineOnExpression.Text = "Line on expression:"
        '
        'txtConnectTCPIPAddress
        '
        Me.txtConnectTCPIPAddress.Location = New System.Drawing.Point(154, 190)
        Me.txtConnectTCPIPAddress.MaxLength = 15
        Me.txtConnectTCPIPAddress.Name = "txtConnectTCPIPAddress"
        Me.txtConnectTCPIPAddress.Size = New System.Drawing.Size(152, 21)
        Me.txtConnectTCPIPAddress.TabIndex = 12
        '
        'txtListenUDPPort
        '
        Me.txtListenUDPPort.Location = New System.Drawing.Point(378, 148)
        Me.txtListenUDPPort.MaxLength = 5
        Me.txtListenUDPPort.Name = "txtListenUDPPort"
        Me.txtListenUDPPort.Size = New System.Drawing.Size(43, 21)
        Me.txtListenUDPPort.TabIndex = 9
        '
        'txtListenTCPPort
        '
        Me.txtListenTCPPort.Location = New System.Drawing.Point(154, 148)
        Me.txtListenTCPPort.MaxLength = 5
        Me.txtListenTCPPort.Name = "txtListenTCPPort"
        Me.txtListenTCPPort.Size = New System.Drawing.Size(43, 21)
        Me.txtListenTCPPort.TabIndex = 7
        '
        'lblCommunicationMode
        '
        Me.lblCommunicationMode.AutoSize = True
        Me.lblCommunicationMode.Location = New System.Drawing.Point(4, 4)
        Me.lblCommunicationMode.Name = "lblCommunicationMode"
        Me.lblCommunicationMode.Size = New System.Drawing.Size(117, 13)
        Me.lblCommunicationMode.TabIndex = 0
        Me.lblCommunicationMode.Text = "Network configuration:"
        '
        'cmsDevice
        '
        Me.cmsDevice.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAddNetworkDevice, Me.mnuAddRS232Device, Me.mnuAddKMTronicDevice, Me.mnuAddSendAEQGPODevice, Me.mnuAddReceiveAEQGPIDevice, Me.cmsSeparator, Me.mnuRemoveDevice})
        Me.cmsDevice.Name = "cmsNetworkDevice"
        Me.cmsDevice.Size = New System.Drawing.Size(308, 142)
        '
        'mnuAddNetworkDevice
        '
        Me.mnuAddNetworkDevice.Name = "mnuAddNetworkDevice"
        Me.mnuAddNetworkDevice.Size = New System.Drawing.Size(307, 22)
        Me.mnuAddNetworkDevice.Text = "Add Virtual Network Device..."
        '
        'mnuAddRS232Device
        '
        Me.mnuAddRS232Device.Name = "mnuAddRS232Device"
        Me.mnuAddRS232Device.Size = New System.Drawing.Size(307, 22)
        Me.mnuAddRS232Device.Text = "Add RS232 Device..."
        '
        'mnuAddKMTronicDevice
        '
        Me.mnuAddKMTronicDevice.Name = "mnuAddKMTronicDevice"
        Me.mnuAddKMTronicDevice.Size = New System.Drawing.Size(307, 22)
        Me.mnuAddKMTronicDevice.Text = "Add KMTronic Device..."
        '
        'mnuAddSendAEQGPODevice
        '
        Me.mnuAddSendAEQGPODevice.Name = "mnuAddSendAEQGPODevice"
        Me.mnuAddSendAEQGPODevice.Size = New System.Drawing.Size(307, 22)
        Me.mnuAddSendAEQGPODevice.Text = "Add Send To AEQ Virtual GPI Device..."
        '
        'mnuAddReceiveAEQGPIDevice
        '
        Me.mnuAddReceiveAEQGPIDevice.Name = "mnuAddReceiveAEQGPIDevice"
        Me.mnuAddReceiveAEQGPIDevice.Size = New System.Drawing.Size(307, 22)
        Me.mnuAddReceiveAEQGPIDevice.Text = "Add Receive From AEQ Virtual GPO Device..."
        '
        'cmsSeparator
        '
        Me.cmsSeparator.Name = "cmsSeparator"
        Me.cmsSeparator.Size = New System.Drawing.Size(304, 6)
        '
        'mnuRemoveDevice
        '
        Me.mnuRemoveDevice.Name = "mnuRemoveDevice"
        Me.mnuRemoveDevice.Size = New System.Drawing.Size(307, 22)
        Me.mnuRemoveDevice.Text = "Remove"
        '
        'lblError
        '
        Me.lblError.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblError.AutoEllipsis = True
        Me.lblError.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblError.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblError.Location = New System.Drawing.Point(127, 784)
        Me.lblError.Name = "lblError"
        Me.lblError.Padding = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblError.Size = New System.Drawing.Size(550, 23)
        Me.lblError.TabIndex = 18
        Me.lblError.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblError.Visible = False
        '
        'pnlBMCMUSBPIODevice
        '
        Me.pnlBMCMUSBPIODevice.Controls.Add(Me.Label4)
        Me.pnlBMCMUSBPIODevice.Controls.Add(Me.txtBMCMDeviceIdOrSerial)
        Me.pnlBMCMUSBPIODevice.Controls.Add(Me.Label2)
        Me.pnlBMCMUSBPIODevice.Controls.Add(Me.Label3)
        Me.pnlBMCMUSBPIODevice.Location = New System.Drawing.Point(3, 3)
        Me.pnlBMCMUSBPIODevice.Name = "pnlBMCMUSBPIODevice"
        Me.pnlBMCMUSBPIODevice.Size = New System.Drawing.Size(550, 91)
        Me.pnlBMCMUSBPIODevice.TabIndex = 20
        Me.pnlBMCMUSBPIODevice.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(25, 73)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(329, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "NB.  If configuring the device using its Serial Number, prefix with @"
        '
        'txtBMCMDeviceIdOrSerial
        '
        Me.txtBMCMDeviceIdOrSerial.Location = New System.Drawing.Point(28, 49)
        Me.txtBMCMDeviceIdOrSerial.Name = "txtBMCMDeviceIdOrSerial"
        Me.txtBMCMDeviceIdOrSerial.Size = New System.Drawing.Size(203, 21)
        Me.txtBMCMDeviceIdOrSerial.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(25, 32)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(150, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Serial Number / Device Index:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(4, 4)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(109, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Device configuration:"
        '
        'cmsDeleteDevice
        '
        Me.cmsDeleteDevice.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDeleteDevice})
        Me.cmsDeleteDevice.Name = "cmsDeleteDevice"
        Me.cmsDeleteDevice.Size = New System.Drawing.Size(146, 26)
        '
        'mnuDeleteDevice
        '
        Me.mnuDeleteDevice.Name = "mnuDeleteDevice"
        Me.mnuDeleteDevice.Size = New System.Drawing.Size(145, 22)
        Me.mnuDeleteDevice.Text = "Delete Device"
        '
        'pnlKMTronicDevice
        '
        Me.pnlKMTronicDevice.Controls.Add(Me.pnlKMUDP)
        Me.pnlKMTronicDevice.Controls.Add(Me.pnlKMUSB)
        Me.pnlKMTronicDevice.Controls.Add(Me.Label5)
        Me.pnlKMTronicDevice.Controls.Add(Me.optKMUDP)
        Me.pnlKMTronicDevice.Controls.Add(Me.optKMUSB)
        Me.pnlKMTronicDevice.Controls.Add(Me.Label1)
        Me.pnlKMTronicDevice.Location = New System.Drawing.Point(3, 3)
        Me.pnlKMTronicDevice.Name = "pnlKMTronicDevice"
        Me.pnlKMTronicDevice.Size = New System.Drawing.Size(553, 205)
        Me.pnlKMTronicDevice.TabIndex = 21
        Me.pnlKMTronicDevice.Visible = False
        '
        'pnlKMUDP
        '
        Me.pnlKMUDP.Controls.Add(Me.txtKMUDPDestinationPort)
        Me.pnlKMUDP.Controls.Add(Me.Label9)
        Me.pnlKMUDP.Controls.Add(Me.txtKMUDPSourcePort)
        Me.pnlKMUDP.Controls.Add(Me.Label8)
        Me.pnlKMUDP.Controls.Add(Me.txtKMUDPaddress)
        Me.pnlKMUDP.Controls.Add(Me.Label7)
        Me.pnlKMUDP.Location = New System.Drawing.Point(160, 87)
        Me.pnlKMUDP.Name = "pnlKMUDP"
        Me.pnlKMUDP.Size = New System.Drawing.Size(263, 105)
        Me.pnlKMUDP.TabIndex = 5
        Me.pnlKMUDP.Visible = False
        '
        'txtKMUDPDestinationPort
        '
        Me.txtKMUDPDestinationPort.Location = New System.Drawing.Point(155, 73)
        Me.txtKMUDPDestinationPort.MaxLength = 5
        Me.txtKMUDPDestinationPort.Name = "txtKMUDPDestinationPort"
        Me.txtKMUDPDestinationPort.Size = New System.Drawing.Size(71, 21)
        Me.txtKMUDPDestinationPort.TabIndex = 5
        Me.txtKMUDPDestinationPort.Text = "12345"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(152, 57)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(96, 13)
        Me.Label9.TabIndex = 4
        Me.Label9.Text = "UDP port (device):"
        '
        'txtKMUDPSourcePort
        '
        Me.txtKMUDPSourcePort.Location = New System.Drawing.Point(7, 73)
        Me.txtKMUDPSourcePort.MaxLength = 5
        Me.txtKMUDPSourcePort.Name = "txtKMUDPSourcePort"
        Me.txtKMUDPSourcePort.Size = New System.Drawing.Size(71, 21)
        Me.txtKMUDPSourcePort.TabIndex = 3
        Me.txtKMUDPSourcePort.Text = "12345"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(4, 57)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(110, 13)
        Me.Label8.TabIndex = 2
        Me.Label8.Text = "UDP port (computer):"
        '
        'txtKMUDPaddress
        '
        Me.txtKMUDPaddress.Location = New System.Drawing.Point(7, 19)
        Me.txtKMUDPaddress.Name = "txtKMUDPaddress"
        Me.txtKMUDPaddress.Size = New System.Drawing.Size(100, 21)
        Me.txtKMUDPaddress.TabIndex = 1
        Me.txtKMUDPaddress.Text = "192.168.1.199"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(4, 3)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(58, 13)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "IP address"
        '
        'pnlKMUSB
        '
        Me.pnlKMUSB.Controls.Add(Me.cboKMTronicSerialPort)
        Me.pnlKMUSB.Controls.Add(Me.lblKMTronicSerialPort)
        Me.pnlKMUSB.Location = New System.Drawing.Point(31, 87)
        Me.pnlKMUSB.Name = "pnlKMUSB"
        Me.pnlKMUSB.Size = New System.Drawing.Size(123, 105)
        Me.pnlKMUSB.TabIndex = 4
        '
        'cboKMTronicSerialPort
        '
        Me.cboKMTronicSerialPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboKMTronicSerialPort.FormattingEnabled = True
        Me.cboKMTronicSerialPort.Location = New System.Drawing.Point(3, 19)
        Me.cboKMTronicSerialPort.Name = "cboKMTronicSerialPort"
        Me.cboKMTronicSerialPort.Size = New System.Drawing.Size(103, 21)
        Me.cboKMTronicSerialPort.TabIndex = 1
        '
        'lblKMTronicSerialPort
        '
        Me.lblKMTronicSerialPort.AutoSize = True
        Me.lblKMTronicSerialPort.Location = New System.Drawing.Point(3, 3)
        Me.lblKMTronicSerialPort.Name = "lblKMTronicSerialPort"
        Me.lblKMTronicSerialPort.Size = New System.Drawing.Size(60, 13)
        Me.lblKMTronicSerialPort.TabIndex = 0
        Me.lblKMTronicSerialPort.Text = "Serial Port:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(4, 4)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(109, 13)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Device configuration:"
        '
        'optKMUDP
        '
        Me.optKMUDP.AutoSize = True
        Me.optKMUDP.Location = New System.Drawing.Point(150, 54)
        Me.optKMUDP.Name = "optKMUDP"
        Me.optKMUDP.Size = New System.Drawing.Size(45, 17)
        Me.optKMUDP.TabIndex = 3
        Me.optKMUDP.Text = "UDP"
        Me.optKMUDP.UseVisualStyleBackColor = True
        '
        'optKMUSB
        '
        Me.optKMUSB.AutoSize = True
        Me.optKMUSB.Checked = True
        Me.optKMUSB.Location = New System.Drawing.Point(150, 31)
        Me.optKMUSB.Name = "optKMUSB"
        Me.optKMUSB.Size = New System.Drawing.Size(44, 17)
        Me.optKMUSB.TabIndex = 2
        Me.optKMUSB.TabStop = True
        Me.optKMUSB.Text = "USB"
        Me.optKMUSB.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(28, 33)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(116, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "KMTronic Device Type:"
        '
        'tabConfigHidden
        '
        Me.tabConfigHidden.Controls.Add(Me.TabPage1)
        Me.tabConfigHidden.Controls.Add(Me.TabPage2)
        Me.tabConfigHidden.Controls.Add(Me.TabPage3)
        Me.tabConfigHidden.Controls.Add(Me.TabPage4)
        Me.tabConfigHidden.Controls.Add(Me.TabPage5)
        Me.tabConfigHidden.Controls.Add(Me.TabPage6)
        Me.tabConfigHidden.Controls.Add(Me.TabPage7)
        Me.tabConfigHidden.Controls.Add(Me.TabPage8)
        Me.tabConfigHidden.Location = New System.Drawing.Point(296, 38)
        Me.tabConfigHidden.Name = "tabConfigHidden"
        Me.tabConfigHidden.SelectedIndex = 0
        Me.tabConfigHidden.Size = New System.Drawing.Size(567, 495)
        Me.tabConfigHidden.TabIndex = 22
        Me.tabConfigHidden.Visible = False
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.fraConfig)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(559, 469)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "config"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.pnlBMCMUSBPIODevice)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(559, 469)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "BMCM"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.pnlKMTronicDevice)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(559, 469)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "KMTronic"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.pnlNetworkDevice)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(559, 469)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "VirtualNetwork"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.pnlRS232)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Size = New System.Drawing.Size(559, 469)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "RS232"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'pnlRS232
        '
        Me.pnlRS232.Controls.Add(Me.cboRS232SerialPort)
        Me.pnlRS232.Controls.Add(Me.lblRS232SerialPort)
        Me.pnlRS232.Location = New System.Drawing.Point(3, 3)
        Me.pnlRS232.Name = "pnlRS232"
        Me.pnlRS232.Size = New System.Drawing.Size(553, 73)
        Me.pnlRS232.TabIndex = 0
        '
        'cboRS232SerialPort
        '
        Me.cboRS232SerialPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRS232SerialPort.FormattingEnabled = True
        Me.cboRS232SerialPort.Location = New System.Drawing.Point(16, 30)
        Me.cboRS232SerialPort.Name = "cboRS232SerialPort"
        Me.cboRS232SerialPort.Size = New System.Drawing.Size(103, 21)
        Me.cboRS232SerialPort.TabIndex = 3
        '
        'lblRS232SerialPort
        '
        Me.lblRS232SerialPort.AutoSize = True
        Me.lblRS232SerialPort.Location = New System.Drawing.Point(16, 14)
        Me.lblRS232SerialPort.Name = "lblRS232SerialPort"
        Me.lblRS232SerialPort.Size = New System.Drawing.Size(60, 13)
        Me.lblRS232SerialPort.TabIndex = 2
        Me.lblRS232SerialPort.Text = "Serial Port:"
        '
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.pnlBrSwitcher)
        Me.TabPage6.Location = New System.Drawing.Point(4, 22)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage6.Size = New System.Drawing.Size(559, 469)
        Me.TabPage6.TabIndex = 5
        Me.TabPage6.Text = "BrSwitcherv1"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'pnlBrSwitcher
        '
        Me.pnlBrSwitcher.Controls.Add(Me.lblBrSwitcherSerialNumber)
        Me.pnlBrSwitcher.Controls.Add(Me.Label6)
        Me.pnlBrSwitcher.Location = New System.Drawing.Point(3, 3)
        Me.pnlBrSwitcher.Name = "pnlBrSwitcher"
        Me.pnlBrSwitcher.Size = New System.Drawing.Size(553, 46)
        Me.pnlBrSwitcher.TabIndex = 1
        '
        'lblBrSwitcherSerialNumber
        '
        Me.lblBrSwitcherSerialNumber.AutoSize = True
        Me.lblBrSwitcherSerialNumber.Location = New System.Drawing.Point(99, 14)
        Me.lblBrSwitcherSerialNumber.Name = "lblBrSwitcherSerialNumber"
        Me.lblBrSwitcherSerialNumber.Size = New System.Drawing.Size(11, 13)
        Me.lblBrSwitcherSerialNumber.TabIndex = 3
        Me.lblBrSwitcherSerialNumber.Text = "-"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(16, 14)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(77, 13)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "Serial Number:"
        '
        'TabPage7
        '
        Me.TabPage7.Controls.Add(Me.pnlAeqGpo)
        Me.TabPage7.Location = New System.Drawing.Point(4, 22)
        Me.TabPage7.Name = "TabPage7"
        Me.TabPage7.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage7.Size = New System.Drawing.Size(559, 469)
        Me.TabPage7.TabIndex = 6
        Me.TabPage7.Text = "AEQ GPO"
        Me.TabPage7.UseVisualStyleBackColor = True
        '
        'pnlAeqGpo
        '
        Me.pnlAeqGpo.Controls.Add(Me.txtAeqGpoIpAddress)
        Me.pnlAeqGpo.Controls.Add(Me.Label11)
        Me.pnlAeqGpo.Controls.Add(Me.Label12)
        Me.pnlAeqGpo.Location = New System.Drawing.Point(3, 3)
        Me.pnlAeqGpo.Name = "pnlAeqGpo"
        Me.pnlAeqGpo.Size = New System.Drawing.Size(550, 91)
        Me.pnlAeqGpo.TabIndex = 21
        Me.pnlAeqGpo.Visible = False
        '
        'txtAeqGpoIpAddress
        '
        Me.txtAeqGpoIpAddress.Location = New System.Drawing.Point(28, 49)
        Me.txtAeqGpoIpAddress.MaxLength = 15
        Me.txtAeqGpoIpAddress.Name = "txtAeqGpoIpAddress"
        Me.txtAeqGpoIpAddress.Size = New System.Drawing.Size(143, 21)
        Me.txtAeqGpoIpAddress.TabIndex = 4
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(25, 32)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(63, 13)
        Me.Label11.TabIndex = 3
        Me.Label11.Text = "IP Address:"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(4, 4)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(109, 13)
        Me.Label12.TabIndex = 2
        Me.Label12.Text = "Device configuration:"
        '
        'TabPage8
        '
        Me.TabPage8.Location = New System.Drawing.Point(4, 22)
        Me.TabPage8.Name = "TabPage8"
        Me.TabPage8.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage8.Size = New System.Drawing.Size(559, 469)
        Me.TabPage8.TabIndex = 7
        Me.TabPage8.Text = "AEQ GPI"
        Me.TabPage8.UseVisualStyleBackColor = True
        '
        'cmdLoadPreset
        '
        Me.cmdLoadPreset.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdLoadPreset.Location = New System.Drawing.Point(798, 9)
        Me.cmdLoadPreset.Name = "cmdLoadPreset"
        Me.cmdLoadPreset.Size = New System.Drawing.Size(94, 23)
        Me.cmdLoadPreset.TabIndex = 23
        Me.cmdLoadPreset.Text = "Load Preset..."
        Me.cmdLoadPreset.UseVisualStyleBackColor = True
        '
        'cmdSavePreset
        '
        Me.cmdSavePreset.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSavePreset.Location = New System.Drawing.Point(898, 9)
        Me.cmdSavePreset.Name = "cmdSavePreset"
        Me.cmdSavePreset.Size = New System.Drawing.Size(94, 23)
        Me.cmdSavePreset.TabIndex = 24
        Me.cmdSavePreset.Text = "Save Preset..."
        Me.cmdSavePreset.UseVisualStyleBackColor = True
        '
        'lblLineConfig
        '
        Me.lblLineConfig.AutoSize = True
        Me.lblLineConfig.Location = New System.Drawing.Point(22, 83)
        Me.lblLineConfig.Name = "lblLineConfig"
        Me.lblLineConfig.Size = New System.Drawing.Size(96, 13)
        Me.lblLineConfig.TabIndex = 4
        Me.lblLineConfig.Text = "Line configuration:"
        Me.lblLineConfig.Visible = False
        '
        'frmConfiguration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1004, 821)
        Me.Controls.Add(Me.cmdSavePreset)
        Me.Controls.Add(Me.cmdLoadPreset)
        Me.Controls.Add(Me.tabConfigHidden)
        Me.Controls.Add(Me.lblError)
        Me.Controls.Add(Me.lblSaving)
        Me.Controls.Add(Me.txtEdit)
        Me.Controls.Add(Me.lblQuerying)
        Me.Controls.Add(Me.cmdRefresh)
        Me.Controls.Add(Me.cmdPatchBay)
        Me.Controls.Add(Me.tvwHardware)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdOK)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(860, 740)
        Me.Name = "frmConfiguration"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "GaldeLio Hardware Service v5 Configuration Editor"
        CType(Me.grdMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraConfig.ResumeLayout(False)
        Me.fraConfig.PerformLayout()
        Me.cmsGrid.ResumeLayout(False)
        Me.pnlNetworkDevice.ResumeLayout(False)
        Me.pnlNetworkDevice.PerformLayout()
        Me.cmsDevice.ResumeLayout(False)
        Me.pnlBMCMUSBPIODevice.ResumeLayout(False)
        Me.pnlBMCMUSBPIODevice.PerformLayout()
        Me.cmsDeleteDevice.ResumeLayout(False)
        Me.pnlKMTronicDevice.ResumeLayout(False)
        Me.pnlKMTronicDevice.PerformLayout()
        Me.pnlKMUDP.ResumeLayout(False)
        Me.pnlKMUDP.PerformLayout()
        Me.pnlKMUSB.ResumeLayout(False)
        Me.pnlKMUSB.PerformLayout()
        Me.tabConfigHidden.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage5.ResumeLayout(False)
        Me.pnlRS232.ResumeLayout(False)
        Me.pnlRS232.PerformLayout()
        Me.TabPage6.ResumeLayout(False)
        Me.pnlBrSwitcher.ResumeLayout(False)
        Me.pnlBrSwitcher.PerformLayout()
        Me.TabPage7.ResumeLayout(False)
        Me.pnlAeqGpo.ResumeLayout(False)
        Me.pnlAeqGpo.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
