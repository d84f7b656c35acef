Imports GaldeLio.Common

''' <summary>
''' Shared constants between client and server
''' </summary>
Public NotInheritable Class HardwareShared

    Public Const HWSERVICE_UPDATES_APP_ID As String = ""
    Public Const HWSERVICE_RAYGUN_APIKEY As String = "<RAYGUN_API_KEY>"
    Public Const HWSERVICE_UPDATE_FEED_LOCATION As String = "https://updates.example/updates/apps/<UPDATE_APP_ID>"
    Public Const HWSERVICE_APPINSIGHTS_CONNSTR As String = "InstrumentationKey=<APPINSIGHTS_INSTRUMENTATION_KEY>;IngestionEndpoint=https://uksouth-1.in.applicationinsights.azure.com/;LiveEndpoint=https://uksouth.livediagnostics.monitor.azure.com/"

    Public Const ServerAddressPrefix = "net.tcp://"
    Public Const ServerAddressSuffixv5 = "/GaldeLio.HardwareService5"
    Public Const ServerAddressSuffixv6 = "/GaldeLio.HardwareService6"


    Public Const HW_CONFIG_DIR_NAME_V5 As String = "Hardware Service v5" 'Directory name in the ApplicationIo full local path
    Public Const HW_CONFIG_DIR_NAME_V6 As String = "Hardware Service v6" 'Directory name in the ApplicationIo full local path

    ''' <summary>
    ''' Per-machine profile folder, the one the server reads (GetLocalFilesDirectory); ProfileName
    ''' "Studio" ends in GaldeLio/Profiles/Studio. The folder is not created here.
    ''' </summary>
    Public Shared ReadOnly Property ProfilePath(ByVal ProfileName) As String
        Get
            ___BRDebug.EnterMethod()
            Dim profileFolder As String = ___BRGeneral.GetLocalFilesDirectory(ProfileName)
            Dim logText As String = "Profile path is " & profileFolder
            ___BRDebug.ExitMethod(logText)
            Return profileFolder
        End Get
    End Property

    Public Const HW_CONFIG_ROOT_NODE_V5 As String = "galdeLio.HardwareService5"
    Public Const HW_CONFIG_ROOT_NODE_V6 As String = "galdeLio.HardwareService6"

    Public Const POSFACTOR As Single = 16383.75 'constant for fader positions

    'A source for line changes
    Public Enum LineChangeSourceEnum
        None = 0
        User = 1
        Service = 2
        ServiceUserCallback = 3
    End Enum

    Public Const InvalidClientHandle As UInteger = 666666
    ''' <summary>The key of the admin queries (AdminQueryState, AdminQueryStateObject, GetAllLineStates).</summary>
    Public Const AdminPassword As String = "{8E78D5F0-B4F3-4744-9F2F-65007F36E7A6}"
    Public Const HTTPClientHandleStub As UInteger = 123456

    ''' <summary>
    ''' Sizes the DaqNaviDevices control arrays (indexes 0 to 999) and their loops, and caps how many
    ''' DAQ boards are listed.
    ''' </summary>
    Public Const MaxDevices As Integer = 1000
    Public Const MaxBmcmDevices As Integer = 10 ' not used
    Public Const MaxLines As Integer = 100
    Public Const MaxClients As Integer = 256  'increased - max of 100 still occasionally reports some SignalR tgt errors!

    ''' <summary>
    ''' Clamps to the TCP port range: -5 gives 0 and 70000 gives 65535.
    ''' </summary>
    Friend Shared Function TCPPortRange(ByRef Value As Integer) As Integer
        If Value < 0 Then
            Return 0
        ElseIf Value > 65535 Then
            Return 65535
        Else
            Return Value
        End If
    End Function

    Public Const ConfigFilenamev5 As String = "HardwareService5.xml" ' not used
    Public Const ConfigFilenamev6 As String = "HardwareService6.xml"
    Public Const HardwareServiceName As String = "GaldeLio Hardware Service v6"

    Public Const DefaultPort As Integer = 12542

    Public Const RegistryKey As String = "SOFTWARE\GaldeLio\HardwareService v6"
    Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Hardware Service v6"

    Public Const CommandTerminator As String = "|"
    Public Const PacketTerminator As String = vbCr

    'Aeq constants
    Public Const DefaultAeqPort As Integer = 2001
    Public Const AeqCommand As String = "AEQ_RUN:"
    Public Const AeqAck As String = "AEQ_ACK:"

    ''' <summary>
    ''' Same file name as ConfigFilenamev6.
    ''' </summary>
    Public Const ConfigFilename As String = "HardwareService6.xml"

    Public Const DefaultHttpPort As Integer = 9180

    Public Shared Sub InitDebug(ByVal customFilePart As String)
        ___BRDebug.InitDebug(customFilePart, Environment.GetCommandLineArgs.ToList)
    End Sub

End Class
