Namespace Hardware6.HardwareConfig
Partial Class frmConfiguration
    Inherits System.Windows.Forms.Form

    Friend WithEvents grdMain As System.Windows.Forms.DataGridView
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents lblActiveLowDesc As System.Windows.Forms.Label
    Friend WithEvents tvwHardware As System.Windows.Forms.TreeView
    Friend WithEvents cmdRefresh As System.Windows.Forms.Button
    Friend WithEvents lblQuerying As System.Windows.Forms.Label
    Friend WithEvents tmrQueryHardware As System.Windows.Forms.Timer
    Friend WithEvents fraConfig As System.Windows.Forms.GroupBox
    Friend WithEvents chkEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents txtEdit As System.Windows.Forms.TextBox
    Friend WithEvents cmsGrid As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAppend As ToolStripMenuItem
    Friend WithEvents mnuAppendLineIndices As ToolStripMenuItem
    Friend WithEvents tipMain As ToolTip

    Friend WithEvents lblDeviceName As Label
    Friend WithEvents txtDeviceDesc As TextBox
    Friend WithEvents lblNoDeviceSelected As Label
    Friend WithEvents lblSaving As Label
    Friend WithEvents pnlNetworkDevice As Panel
    Friend WithEvents txtListenUDPPort As System.Windows.Forms.TextBox
    Friend WithEvents txtListenTCPPort As System.Windows.Forms.TextBox
    Friend WithEvents lblCommunicationMode As System.Windows.Forms.Label
    Friend WithEvents txtConnectTCPIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents cmsDevice As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAddNetworkDevice As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmsSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRemoveDevice As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtLineOffExpression As System.Windows.Forms.TextBox
    Friend WithEvents txtLineOnExpression As System.Windows.Forms.TextBox
    Friend WithEvents lblLineOffExpression As System.Windows.Forms.Label
    Friend WithEvents lblLineOnExpression As System.Windows.Forms.Label
    Friend WithEvents lblError As System.Windows.Forms.Label
    Friend WithEvents lblSendUdpPort As System.Windows.Forms.Label
    Friend WithEvents chkKeepConnected As System.Windows.Forms.CheckBox
    Friend WithEvents chkSendUDP As System.Windows.Forms.CheckBox
    Friend WithEvents chkConnectTCP As System.Windows.Forms.CheckBox
    Friend WithEvents chkListenUDPEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents chkListenTCPEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents lblOutputsOnly As System.Windows.Forms.Label
    Friend WithEvents lblInputsOnly As System.Windows.Forms.Label
    Friend WithEvents txtConnectUDPPort As System.Windows.Forms.TextBox
End Class
End Namespace
