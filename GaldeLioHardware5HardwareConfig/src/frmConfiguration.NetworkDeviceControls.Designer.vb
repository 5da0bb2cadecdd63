Partial Class frmConfiguration
    Inherits System.Windows.Forms.Form

    Friend WithEvents cmdLoadPreset As Button
    Friend WithEvents cmdSavePreset As Button
    Friend WithEvents cmdEditTerminator As Button
    Friend WithEvents txtVNDTerminator As TextBox
    Friend WithEvents lblCommandTerminator As Label
    Friend WithEvents cmdVNDEditSendOnConnect As Button
    Friend WithEvents txtVNDSendOnConnect As TextBox
    Friend WithEvents chkVNDSendOnConnect As CheckBox
    Friend WithEvents cmdTerminatorInfo As Button
    Friend WithEvents chkVNDUseComPort As CheckBox
    Friend WithEvents txtVNDComPortSettings As TextBox
    Friend WithEvents lblVNDComPortSettings As Label
    Friend WithEvents cboVNDComPort As ComboBox
    Friend WithEvents lblLineConfig As Label

End Class
