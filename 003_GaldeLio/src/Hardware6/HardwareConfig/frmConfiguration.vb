' Edits a hardware configuration held by a hardware server, reached through a duplex WCF channel
' whose factory and proxy are kept in fields alongside a client handle. Because the form
' implements IHardwareCallback, the same instance receives the server's callbacks. The callback
' attribute turns off the synchronization context, so those calls can arrive off the UI thread,
' and reentrant mode lets a callback come in while an outgoing call is still pending. It also
' implements IMessageFilter to see window messages before controls do. On closing, unsaved edits
' lead to a Yes/No/Cancel prompt, and the server connection is released only once closing is
' settled.
Imports System.ServiceModel
Imports GaldeLio.Common6
Imports GaldeLio.HardwareServiceCore6

Namespace Hardware6.HardwareConfig
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Reentrant, AutomaticSessionShutdown:=True, UseSynchronizationContext:=False, MaxItemsInObjectGraph:=2147483647)>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmConfiguration
    Inherits System.Windows.Forms.Form
    Implements IHardwareCallback, IMessageFilter

#Region "Local Constants"
    ''' <summary>
    ''' Column indexes of the line grid, from 0 to 9; cells are addressed by these numbers, so they
    ''' must match the order of the grid's columns.
    ''' </summary>
    Private Const ColumnLine As Integer = 0
    Private Const ColumnType As Integer = 1
    Private Const ColumnColor As Integer = 2
    Private Const ColumnActiveLow As Integer = 3
    Private Const ColumnDescription As Integer = 4
    Private Const ColumnVNDTime As Integer = 5
    Private Const ColumnVNDTimeInfo As Integer = 6
    Private Const ColumnVNDOn As Integer = 7
    Private Const ColumnVNDOff As Integer = 8
    Private Const ColumnScript As Integer = 9
#End Region

#Region "Local Variables"

    Private mServer As HardwareServiceCore6.IHardwareServer
    Private mFactory As DuplexChannelFactory(Of HardwareServiceCore6.IHardwareServer)
    Private mClientHandle As Integer   'Handle to this client connection for communication with the server.
    Private mLocalDevice As DeviceBase
    Private mCurrentDevice As DeviceBase
    Private mEdited As Boolean
    Private mbSelecting As Boolean
    Private mSelectionStartCol, mSelectionStartRow As Integer
    Private mbLoading As Boolean
    Private mGridScroll As Boolean
    Private mCurrentConfig As HardwareConfiguration

#End Region

#Region "Constants"

    Private Const Icon_HardwareCard = 0
    Private Const Icon_Joystick = 1
    Private Const Icon_Folder = 2
    Private Const Icon_Exclamation = 3
    Private Const Icon_Network = 4
    Private Const Icon_RS232 = 5
    Private Const Icon_BMCMUSBPIO = 6
    Private Const Icon_KMTronic = 7
    Private Const Icon_BrSwitcher = 8
    Private Const Icon_AeqGpo = 9
    ''' <summary>
    ''' Icon_AeqGpo and Icon_AeqGpi both hold 9, so any code choosing by these values gets the same
    ''' index for both kinds.
    ''' </summary>
    Private Const Icon_AeqGpi = 9

#End Region

    Private _ChangingDevice As Boolean

#Region "IMessageFilter"
    Private mMouseOverGrid As Boolean
#End Region

#Region "Properties"
    Private WithEvents mClient As Connection
#End Region

#Region "Controls"

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtConnectUDPIPAddress As TextBox
    Friend WithEvents lblConnectTcpPort As Label
    Friend WithEvents txtConnectTCPPort As TextBox
    Friend WithEvents pnlBMCMUSBPIODevice As Panel
    Friend WithEvents Label4 As Label
    Friend WithEvents txtBMCMDeviceIdOrSerial As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents cmsDeleteDevice As ContextMenuStrip
    Friend WithEvents mnuDeleteDevice As ToolStripMenuItem
    Friend WithEvents pnlKMTronicDevice As Panel
    Friend WithEvents pnlKMUDP As Panel
    Friend WithEvents Label9 As Label
    Friend WithEvents txtKMUDPSourcePort As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents txtKMUDPaddress As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents pnlKMUSB As Panel
    Friend WithEvents lblKMTronicSerialPort As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents optKMUDP As RadioButton
    Friend WithEvents optKMUSB As RadioButton
    Friend WithEvents Label1 As Label
    Friend WithEvents txtKMUDPDestinationPort As TextBox
    Friend WithEvents cboKMTronicSerialPort As ComboBox
    Friend WithEvents tabConfigHidden As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents TabPage4 As TabPage
    Friend WithEvents TabPage5 As TabPage
    Friend WithEvents pnlRS232 As Panel
    Friend WithEvents cboRS232SerialPort As ComboBox
    Friend WithEvents lblRS232SerialPort As Label
    Friend WithEvents mnuAddRS232Device As ToolStripMenuItem
    Friend WithEvents mnuAddKMTronicDevice As ToolStripMenuItem
    Friend WithEvents TabPage6 As TabPage
    Friend WithEvents pnlBrSwitcher As Panel
    Friend WithEvents lblBrSwitcherSerialNumber As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents TabPage7 As TabPage
    Friend WithEvents pnlAeqGpo As Panel
    Friend WithEvents txtAeqGpoIpAddress As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents mnuAddSendAEQGPODevice As ToolStripMenuItem
    Friend WithEvents TabPage8 As TabPage
    Friend WithEvents mnuAddReceiveAEQGPIDevice As ToolStripMenuItem
    Friend WithEvents cmdDAQInfo As Button
    Friend WithEvents lblTextMatchAdvancedInfo As Label
    Friend WithEvents lblTextMatchSingleInfo As Label
    Friend WithEvents optTextMatchAdvanced As RadioButton
    Friend WithEvents optTextMatchSingle As RadioButton
    Friend WithEvents lblTextMatchMode As Label

#End Region

#Region "frmHardwareServiceConfig Events"

    ''' <summary>
    ''' Runs for every close request, whether it comes from code or from the user; the answer to the
    ''' prompt sets both DialogResult and whether closing goes ahead.
    ''' </summary>
    Private Sub frmHardwareServiceConfig_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ___BRDebug.EnterMethod()
        Dim bClose As Boolean = False

        If BeenEdited Then
            ' MsgBoxStyle.OkCancel (1) Or MsgBoxStyle.AbortRetryIgnore (2) gives 3, the
            ' YesNoCancel style, which is why the cases test Yes, No and Cancel rather than OK or
            ' Abort.
            Select Case MsgBox("The configuration has been modified.  Do you want to save the changes ?", MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, My.Application.Info.Title)
                Case MsgBoxResult.Yes
                    If Save() Then
                        Me.DialogResult = Windows.Forms.DialogResult.OK
                        bClose = True
                    Else
                        ' A failed save cancels the close, so the form and its unsaved edits stay
                        ' open.
                        e.Cancel = True
                    End If
                Case MsgBoxResult.No
                    ' No discards the edits and closes with Cancel, so the caller can tell that
                    ' nothing was saved.
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                    bClose = True
                Case MsgBoxResult.Cancel
                    ' Cancel keeps the form open and leaves bClose False, so the server connection
                    ' stays in use.
                    e.Cancel = True
            End Select
        Else
            ' Nothing was edited, so the form closes without asking, keeping the OK of a save.
            If Me.DialogResult <> Windows.Forms.DialogResult.OK Then Me.DialogResult = Windows.Forms.DialogResult.Cancel
            bClose = True
        End If

        ' The connection is closed only when closing really proceeds; a cancelled close keeps the
        ' channel so the form can still talk to the server.
        If bClose Then
            CloseServerConnection()
        End If

        ' Reached on every path through the handler, so each EnterMethod has its matching
        ' ExitMethod.
        ___BRDebug.ExitMethod()
    End Sub
#End Region


End Class
End Namespace
