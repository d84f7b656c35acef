Imports System.ServiceModel

''' <summary>
''' The service contract that clients reach over net.tcp at /GaldeLio.HardwareService5.
''' Each operation is the one HardwareServer implements and Connection calls.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IHardwareCallback))>
Public Interface IHardwareServer
    ''' <summary>
    ''' The ByRef handle and id key are sent back to the client in the reply message, so the values
    ''' the server assigns reach the caller along with the return code.
    ''' </summary>
    <OperationContract()> Function Register(RegistrationKey As String, YourConnectionReference As String, ByRef iClientHandle As UInteger, ByRef sClientIdKey As String) As HardwareReturnCodeEnum
    ''' <summary>
    ''' The default of True is filled in by the VB compiler at the call site, not by WCF, so a
    ''' client proxy built from service metadata passes CheckIP itself.
    ''' </summary>
    <OperationContract()> Function UnRegister(ClientHandle As UInteger, Optional CheckIP As Boolean = True) As HardwareReturnCodeEnum
    <OperationContract()> Function Ping(ClientHandle As UInteger) As HardwareReturnCodeEnum
    <OperationContract()> Function QueryHardware() As HardwareConfiguration
    <OperationContract()> Function QueryHardware2() As HardwareConfiguration
    <OperationContract()> Function QueryHardware3() As HardwareConfiguration
    <OperationContract()> Function QueryHardwareSlim() As List(Of HardwareDeviceInformation)
    <OperationContract()> Function GetAvailableHardware() As HardwareConfiguration
    <OperationContract()> Function GetAllHardware() As HardwareConfiguration
    <OperationContract()> Function GetAvailableDaqDevices() As List(Of DeviceBase)
    <OperationContract()> Function GetAvailableJoystickDevices() As List(Of DeviceBase)
    <OperationContract()> Function GetAvailableKMTronicDevices() As List(Of DeviceBase)
    <OperationContract()> Function SetHardwareConfig(newConfig As HardwareConfiguration) As HardwareReturnCodeEnum
    <OperationContract()> Function SetHardwareLine(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer, newState As HardwareLineStateEnum, Duration As TimeSpan) As HardwareReturnCodeEnum
    <OperationContract()> Function GetLineState(ClientHandle As UInteger, ServiceDeviceIndex As Integer, LineIndex As Integer) As HardwareLineStateEnum
    <OperationContract()> Function GetLineIsOn(ClientHandle As UInteger, ServiceDeviceIndex As Integer, LineIndex As Integer) As Boolean
    <OperationContract()> Function GetAllLineStates(Password As String) As List(Of CurrentLineState)
    <OperationContract()> Function Subscribe(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum
    ''' <summary>
    ''' currentLineState comes back in the reply, as Register's ByRef parameters do, so the caller
    ''' gets the subscription result and the line state in one call.
    ''' </summary>
    <OperationContract()> Function SubscribeWithStateReturn(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer, ByRef currentLineState As Boolean) As HardwareReturnCodeEnum
    <OperationContract()> Function Unsubscribe(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum
    <OperationContract()> Function SubscribeToMonitoring(ClientHandle As Integer) As HardwareReturnCodeEnum
    <OperationContract()> Function UnsubscribeFromMonitoring(ClientHandle As Integer) As HardwareReturnCodeEnum
    <OperationContract()> Function RegisterHeartbeatLine(ClientHandle As UInteger, DeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum
    <OperationContract()> Function UnregisterHeartbeatLine(ClientHandle As UInteger, DeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum
    ''' <summary>
    ''' The server fills config, and it is returned in the reply next to the return code.
    ''' </summary>
    <OperationContract()> Function GetPatchBayConfiguration(ByRef config As PatchBay) As HardwareReturnCodeEnum
    <OperationContract()> Function SetPatchBayConfiguration(config As PatchBay) As HardwareReturnCodeEnum
    <OperationContract()> Function AdminQueryState(Password As String) As String
    <OperationContract()> Function AdminQueryStateObject(Password As String) As HardwareServerState
    <OperationContract()> Function GetVersion() As Version
    ''' <summary>
    ''' HardwareService.OnStop calls this same operation before Dispose, and clients can also call
    ''' it through the contract.
    ''' </summary>
    <OperationContract()> Function StopServer() As Boolean
    <OperationContract()> Function RegisterHttp(RegistrationKey As String, YourConnectionReference As String, sClientIdKey As String, ipAddress As String) As ClientRegistrationResult
    <OperationContract()> Function UnregisterHttp(connectionReference As String) As HardwareReturnCodeEnum
    <OperationContract()> Function SetHardwareLineHttp(clientReference As String, deviceReference As Integer, lineIndex As Integer, newState As HardwareLineStateEnum, pulseDuration As TimeSpan) As HardwareReturnCodeEnum
    <OperationContract()> Function SubscribeHttp(clientReference As String, deviceReference As Integer) As HardwareReturnCodeEnum
    <OperationContract()> Function UnsubscribeHttp(clientReference As String, deviceReference As Integer) As HardwareReturnCodeEnum
    <OperationContract()> Function GetLineStateHttp(clientReference As String, deviceReference As Integer, lineIndex As Integer) As HardwareLineStateEnum
End Interface

''' <summary>
''' What the server calls back on a net.tcp client (Connection) and on a SignalR client.
''' </summary>
Public Interface IHardwareCallback
    ''' <summary>
    ''' One-way: the server sends without waiting for a reply, and exceptions thrown by the client
    ''' are not reported back. The event list built by each pass of UpdateHardwareExAllEvents is
    ''' sorted ascending by timestamp before UpdateThreadEx passes it to UpdateClients.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub HardwareEvents(ClientKey As String, Events As List(Of HardwareEvent))
    <OperationContract(IsOneWay:=True)> Sub ServiceTerminating()
    <OperationContract(IsOneWay:=True)> Sub HardwareConfigurationChanged(NewConfig As HardwareConfiguration)
End Interface

''' <summary>
''' What the server pushes to SignalR clients of the HardcoreManager hub when the configuration changes.
''' </summary>
Public Interface IHardwareCallbackHttp
    Sub HardwareConfigurationChanged(devices As List(Of HardwareDeviceInformation))
End Interface

''' <summary>
''' Each member after OK takes the next value up, so NotRegistered is 3 and InternalError is 13.
''' Inserting a member shifts the number of every member after it.
''' </summary>
Public Enum HardwareReturnCodeEnum
    OK = 0
    InvalidRegistrationKey
    InvalidParameter
    NotRegistered
    TooManyClients
    DeviceNotAvailable
    LineNotAvailable
    NotAnOutputLine
    AlreadySubscribed
    NotSubscribed
    HeartbeatLineNotRegistered
    PermissionDenied
    CommunicationError
    InternalError
End Enum

''' <summary>
''' The values are Clear 0, Set 1, Pulse 2, Flash 3, Changing 4 and Invalid 5. Set is bracketed
''' because it is a VB keyword. UpdateThreadEx counts only Clear-to-Set and Set-to-Clear changes,
''' while FilterDupsAnd2WayPatchBayEvents treats Changing, Clear and Set entries as link triggers.
''' </summary>
Public Enum HardwareLineStateEnum
    Clear = 0
    [Set] = 1
    Pulse
    Flash
    Changing
    Invalid
End Enum

''' <summary>
''' WriteConfiguration saves lineType with CInt, so Output is written as 2. Reordering these members
''' changes what numbers already saved in config files mean.
''' </summary>
Public Enum HardwareLineTypeEnum
    Unused = 0
    Input
    Output
End Enum

''' <summary>
''' Invalid is 0, so a field of this type that was never assigned reads as Invalid.
''' </summary>
Public Enum HardwareClientConnectionStateEnum
    Invalid = 0
    Connected
    Disconnected
End Enum

''' <summary>
''' Mirrors System.ServiceModel.CommunicationState, which Connection.ConnectionState converts.
''' </summary>
Public Enum HardwareCommunicationState
    ''' <summary>
    ''' The values 0 to 5 follow CommunicationState's member order. A numeric cast between the two
    ''' types keeps its meaning only while the orders match.
    ''' </summary>
    Created = 0
    Opening
    Opened
    Closing
    Closed
    Faulted
End Enum
