Namespace Hardware6.HardwareConfig
Partial Class frmConfiguration
    Inherits System.Windows.Forms.Form

    Friend WithEvents cmdLoadPreset As System.Windows.Forms.Button
    Friend WithEvents cmdSavePreset As System.Windows.Forms.Button
    Friend WithEvents cmdEditTerminator As System.Windows.Forms.Button
    Friend WithEvents txtVNDTerminator As System.Windows.Forms.TextBox
    Friend WithEvents lblCommandTerminator As System.Windows.Forms.Label
    Friend WithEvents cmdVNDEditSendOnConnect As System.Windows.Forms.Button
    Friend WithEvents txtVNDSendOnConnect As System.Windows.Forms.TextBox
    Friend WithEvents chkVNDSendOnConnect As System.Windows.Forms.CheckBox
    Friend WithEvents cmdTerminatorInfo As System.Windows.Forms.Button
    Friend WithEvents chkVNDUseComPort As System.Windows.Forms.CheckBox
    Friend WithEvents txtVNDComPortSettings As System.Windows.Forms.TextBox
    Friend WithEvents lblVNDComPortSettings As System.Windows.Forms.Label
    Friend WithEvents cboVNDComPort As System.Windows.Forms.ComboBox
    Friend WithEvents lblLineConfig As System.Windows.Forms.Label
    Friend WithEvents btnEditGlobalScript As Button
    Friend WithEvents btnEditStartupScript As Button
    Friend WithEvents txtDeviceReference As TextBox
    Friend WithEvents lblDeviceReference As Label
    Friend WithEvents cmdCopyDeviceRef As Button
    Friend WithEvents grpGlobalScript As GroupBox
    Friend WithEvents chkAlwaysRunGlobalScript As CheckBox
    Friend WithEvents chkRunGlobalScript As CheckBox
    Friend WithEvents grpStartupScript As GroupBox
    Friend WithEvents chkRunStartupScript As CheckBox
End Class
End Namespace
