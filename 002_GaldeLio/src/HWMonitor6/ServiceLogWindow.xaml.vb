' Shows an administrative view of the hardware service: a tree with the service log and the
' connected clients, and the log events of the selected node. RefreshConnectionInfo asks the
' service for its state through the Connection, using the admin password, and fills Connections,
' ServiceEvents, ServerVersion and StartTime. It runs in the constructor and on the Refresh
' button. Selecting a node goes through SelectedNode, which loads either a client's log or the
' service log into Events and sets SelectedNodeType, which keeps the two boolean flags in step.
' Event records from the service are copied into HWClientEntry rows whose timestamp is already
' formatted text, and ServiceInfo just wraps a list of such rows.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.HardwareServiceCore6

Namespace HWMonitor6

Public Class ServiceLogWindow
    Inherits Window
    Implements INotifyPropertyChanged

#Region "Properties"
    ''' <summary>
    ''' With 3 clients this returns the localised label followed by " (3)"; before any list arrives
    ''' it shows " (0)". It has no field of its own, so the Connections setter raises its change
    ''' notification.
    ''' </summary>
    Public ReadOnly Property ConnectionsText() As String
        Get

            If Connections IsNot Nothing Then
                Return Localisation.My.Resources.GeneralResources.ConnectionsText & String.Format(" ({0})", Connections.Count)
            Else
                Return Localisation.My.Resources.GeneralResources.ConnectionsText & " (0)"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The last state snapshot the service returned. A Nothing reply still replaces it but leaves
    ''' the displayed properties at their earlier values.
    ''' </summary>
    Private _state As HardwareServerState

#End Region

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

    ''' <summary>
    ''' The connection used for the admin query; when it is Nothing, refreshes do nothing.
    ''' </summary>
    Private WithEvents _Client As Connection


    Public Sub New(ByVal client As Connection)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _Client = client
        ' Loaded before the window is shown, so bindings see data on first display.
        RefreshConnectionInfo()

    End Sub

    ''' <summary>
    ''' ServiceLog is compared against the Tag of a tree item in SelectedNode, so it must match the
    ''' Tag that the service-log item carries.
    ''' </summary>
    Enum NodeTypeEnum
        ServiceLog = 1
        Client = 2
        None = 3
    End Enum

    ''' <summary>
    ''' Starts at 0, which is no member of the enum, so the first assignment of any value, None
    ''' included, raises notifications and sets both flags.
    ''' </summary>
    Dim _SelectedNodeType As NodeTypeEnum
    Public Property SelectedNodeType() As NodeTypeEnum
        Get
            Return _SelectedNodeType
        End Get
        Set(value As NodeTypeEnum)
            If Not _SelectedNodeType.Equals(value) Then
                _SelectedNodeType = value
                NotifyPropertyChanged("SelectedNodeType")
                ' Client sets only SelectedNodeIsClient, ServiceLog sets only
                ' SelectedNodeIsService, and None clears both.
                SelectedNodeIsClient = (_SelectedNodeType = NodeTypeEnum.Client)
                SelectedNodeIsService = (_SelectedNodeType = NodeTypeEnum.ServiceLog)
            End If
        End Set
    End Property

    Dim _SelectedNodeIsService As Boolean
    Public Property SelectedNodeIsService() As Boolean
        Get
            Return _SelectedNodeIsService
        End Get
        Set(value As Boolean)
            If Not _SelectedNodeIsService.Equals(value) Then
                _SelectedNodeIsService = value
                NotifyPropertyChanged("SelectedNodeIsService")
            End If
        End Set
    End Property

    Dim _SelectedNodeIsClient As Boolean
    Public Property SelectedNodeIsClient() As Boolean
        Get
            Return _SelectedNodeIsClient
        End Get
        Set(value As Boolean)
            If Not _SelectedNodeIsClient.Equals(value) Then
                _SelectedNodeIsClient = value
                NotifyPropertyChanged("SelectedNodeIsClient")
            End If
        End Set
    End Property

    Dim _ServerVersion As String
    Public Property ServerVersion() As String
        Get
            Return _ServerVersion
        End Get
        Private Set(value As String)
            ' A Nothing field makes the first assignment always notify.
            If _ServerVersion Is Nothing OrElse Not _ServerVersion.Equals(value) Then
                _ServerVersion = value
                NotifyPropertyChanged("ServerVersion")
            End If
        End Set
    End Property

    Dim _StartTime As String
    Public Property StartTime() As String
        Get
            Return _StartTime
        End Get
        Private Set(value As String)
            If _StartTime Is Nothing OrElse Not _StartTime.Equals(value) Then
                _StartTime = value
                NotifyPropertyChanged("StartTime")
            End If
        End Set
    End Property

    Dim _SelectedClient As ClientConnectionInfo
    Public Property SelectedClient() As ClientConnectionInfo
        Get
            Return _SelectedClient
        End Get
        Set(value As ClientConnectionInfo)
            ' Notifies on every assignment, even for the same client. Nothing empties the current
            ' Events list in place, which raises no Events notification; a client gets a fresh
            ' list of rows built from its LogEvents.
            _SelectedClient = value
            NotifyPropertyChanged("SelectedClient")
            If _SelectedClient Is Nothing Then
                Events.Clear()
            Else
                Events = _SelectedClient.LogEvents.Select(Function(ev) New HWClientEntry(ev.Timestamp, ev.EventText, ev.Status)).ToList
            End If
        End Set
    End Property

    Dim _ServiceEvents As ServiceInfo
    Public Property ServiceEvents() As ServiceInfo
        Get
            Return _ServiceEvents
        End Get
        Set(value As ServiceInfo)
            If _ServiceEvents Is Nothing OrElse Not _ServiceEvents.Equals(value) Then
                _ServiceEvents = value
                NotifyPropertyChanged("ServiceEvents")
            End If
        End Set
    End Property

    Dim _Events As List(Of HWClientEntry)
    Public Property Events() As List(Of HWClientEntry)
        Get
            Return _Events
        End Get
        Set(value As List(Of HWClientEntry))
            ' List Equals compares references, so any new list notifies, while changes made inside
            ' the same list do not.
            If _Events Is Nothing OrElse Not _Events.Equals(value) Then
                _Events = value
                NotifyPropertyChanged("Events")
            End If
        End Set
    End Property

    Dim _Connections As List(Of ClientConnectionInfo)
    Public Property Connections() As List(Of ClientConnectionInfo)
        Get
            Return _Connections
        End Get
        Private Set(value As List(Of ClientConnectionInfo))
            ' ConnectionsText is raised as well because its text is built from this list's count.
            If _Connections Is Nothing OrElse Not _Connections.Equals(value) Then
                _Connections = value
                NotifyPropertyChanged("Connections")
                NotifyPropertyChanged("ConnectionsText")
            End If
        End Set
    End Property

    Dim _SelectedItem As HWClientEntry
    Public Property SelectedItem() As HWClientEntry
        Get
            Return _SelectedItem
        End Get
        Set(value As HWClientEntry)
            If _SelectedItem Is Nothing OrElse Not _SelectedItem.Equals(value) Then
                _SelectedItem = value
                NotifyPropertyChanged("SelectedItem")
            End If
        End Set
    End Property

    Dim _SelectedNode As Object
    Public Property SelectedNode() As Object
        Get
            Return _SelectedNode
        End Get
        Set(value As Object)
            ' A bound ClientConnectionInfo goes through SelectedClient. A Telerik RadTreeViewItem
            ' tagged ServiceLog shows the service events, or Nothing if ServiceEvents is unset.
            ' Anything else clears Events and gives type None. The type is set last, so the flags
            ' change after Events is filled.
            If _SelectedNode Is Nothing OrElse Not _SelectedNode.Equals(value) Then
                _SelectedNode = value
                NotifyPropertyChanged("SelectedNode")
                Dim NewType As NodeTypeEnum = NodeTypeEnum.None
                If TypeOf (_SelectedNode) Is ClientConnectionInfo Then
                    SelectedClient = DirectCast(_SelectedNode, ClientConnectionInfo)
                    NewType = NodeTypeEnum.Client
                ElseIf TypeOf (_SelectedNode) Is Telerik.Windows.Controls.RadTreeViewItem Then
                    If (TryCast(_SelectedNode, Telerik.Windows.Controls.RadTreeViewItem)).Tag = NodeTypeEnum.ServiceLog Then
                        Events = ServiceEvents?.Events()
                        NewType = NodeTypeEnum.ServiceLog
                    Else
                        Events = Nothing
                    End If
                Else
                    Events = Nothing
                End If
                SelectedNodeType = NewType
            End If
        End Set
    End Property

#Region "Code to deal with the button at the bottom"
    Private Sub CloseButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CloseButton.Click
        ' Setting DialogResult closes a window opened with ShowDialog, which then returns True.
        Me.DialogResult = True
    End Sub

    Private Sub RefreshButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RefreshButton.Click
        RefreshConnectionInfo()
    End Sub

#End Region

    Private Sub RefreshConnectionInfo()
        If _Client Is Nothing Then Return
        ' The reply replaces _state before the null check below.
        _state = _Client.AdminQueryStateObject(HardwareShared.AdminPassword)
        If _state IsNot Nothing Then
            Me.Connections = _state.Clients
            Dim si As New ServiceInfo()
            ' Server events become HWClientEntry rows in a new ServiceInfo on every refresh.
            ' Events is only set from SelectedNode, so a displayed log keeps its old rows until a
            ' node is selected again.
            si.Events = _state.ServerEvents.Select(Function(ev) New HWClientEntry(ev.Timestamp, ev.EventText, ev.Status)).ToList
            Me.ServiceEvents = si
            Me.ServerVersion = _state.ServerVersion.ToString
            ' Converted to local time and formatted in the current culture's default format.
            Me.StartTime = _state.StartTime.ToLocalTime.ToString
        End If
    End Sub

    Private Sub ConnectionsWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        ' Language is taken from the current culture here for the same reason as in the main
        ' window.
        HelperWpf.DisableMinimizeButton(Me)
    End Sub
End Class

''' <summary>
''' Holds the service log rows so that ServiceEvents can swap them as one object on each refresh.
''' </summary>
Public Class ServiceInfo
    Dim _Events As List(Of HWClientEntry)
    Public Property Events() As List(Of HWClientEntry)
        Get
            Return _Events
        End Get
        Set(value As List(Of HWClientEntry))
            _Events = value
        End Set
    End Property
End Class

Public Class HWClientEntry
    Enum StatusEnum
        OK = 0
        [Error] = 1
    End Enum

    Private _Timestamp As String
    Public Property Timestamp() As String
        Get
            Return _Timestamp
        End Get
        Set(value As String)
            _Timestamp = value
        End Set
    End Property

    Private _EventText As String
    Public Property EventText() As String
        Get
            Return _EventText
        End Get
        Set(value As String)
            _EventText = value
        End Set
    End Property

    Private _Status As StatusEnum
    Public Property Status() As StatusEnum
        Get
            Return _Status
        End Get
        Set(value As StatusEnum)
            _Status = value
        End Set
    End Property

    Public Sub New(ByVal time As DateTime, ByVal text As String, ByVal status As StatusEnum)
        ' "G" formats as the culture's short date followed by its long time, so the sort order and
        ' look of Timestamp follow the current culture.
        Me.Timestamp = time.ToString("G")
        Me.EventText = text
        Me.Status = status
    End Sub
End Class

End Namespace
