Partial Class frmConfiguration
    Inherits System.Windows.Forms.Form

    Friend WithEvents grdMain As System.Windows.Forms.DataGridView
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents lblActiveLowDesc As System.Windows.Forms.Label
    Friend WithEvents tvwHardware As System.Windows.Forms.TreeView
    Friend WithEvents cmdRefresh As System.Windows.Forms.Button
    Friend WithEvents cmdPatchBay As System.Windows.Forms.Button
    Friend WithEvents lblQuerying As System.Windows.Forms.Label
    Friend WithEvents tmrQueryHardware As System.Windows.Forms.Timer
    Friend WithEvents fraConfig As System.Windows.Forms.GroupBox
    Friend WithEvents chkEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents txtEdit As System.Windows.Forms.TextBox
    Friend WithEvents cmsGrid As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAppend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAppendLineIndices As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tipMain As System.Windows.Forms.ToolTip
    Friend WithEvents lblDeviceName As System.Windows.Forms.Label
    Friend WithEvents txtDeviceDesc As System.Windows.Forms.TextBox
    Friend WithEvents lblNoDeviceSelected As System.Windows.Forms.Label
    Friend WithEvents lblSaving As System.Windows.Forms.Label
    Friend WithEvents pnlNetworkDevice As System.Windows.Forms.Panel
    Friend WithEvents txtListenUDPPort As System.Windows.Forms.TextBox
    Friend WithEvents txtListenTCPPort As TextBox
    Friend WithEvents lblCommunicationMode As Label
    Friend WithEvents txtConnectTCPIPAddress As TextBox
    Friend WithEvents cmsDevice As ContextMenuStrip
    Friend WithEvents mnuAddNetworkDevice As ToolStripMenuItem
    Friend WithEvents cmsSeparator As ToolStripSeparator
    Friend WithEvents mnuRemoveDevice As ToolStripMenuItem
    Friend WithEvents txtLineOffExpression As TextBox
    Friend WithEvents txtLineOnExpression As TextBox
    Friend WithEvents lblLineOffExpression As Label
    Friend WithEvents lblLineOnExpression As Label
    Friend WithEvents lblError As Label
    Friend WithEvents lblSendUdpPort As Label
    Friend WithEvents chkKeepConnected As CheckBox
    Friend WithEvents chkSendUDP As CheckBox
    Friend WithEvents chkConnectTCP As CheckBox
    Friend WithEvents chkListenUDPEnabled As CheckBox
    Friend WithEvents chkListenTCPEnabled As CheckBox
    Friend WithEvents lblOutputsOnly As Label
    Friend WithEvents lblInputsOnly As Label
    Friend WithEvents txtConnectUDPPort As TextBox
End Class
