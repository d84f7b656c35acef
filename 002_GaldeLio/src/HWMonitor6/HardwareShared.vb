Imports System.Xml

Namespace HWMonitor6
	Public NotInheritable Class HardwareShared
		''' <summary>
		''' Records what caused a line change. None is the enum's default value because it is the
		''' first member.
		''' </summary>
		Public Enum LineChangeSourceEnum
			None
			User
			[Service]
			ServiceUserCallback
		End Enum

		Public Const HWSERVICE_UPDATES_APP_ID = ""
		Public Const HWSERVICE_RAYGUN_APIKEY As String = "YOUR_RAYGUN_API_KEY"
		Public Const HWSERVICE_UPDATE_FEED_LOCATION As String = "https://portal.example/updates/apps/00000000-0000-0000-0000-000000000000"
		Public Const HWSERVICE_APPINSIGHTS_CONNSTR = "InstrumentationKey=YOUR_INSTRUMENTATION_KEY;IngestionEndpoint=https://uksouth-1.in.applicationinsights.azure.com/;LiveEndpoint=https://uksouth.livediagnostics.monitor.azure.com/"

		''' <summary>
		''' The v5 and v6 constants come in pairs (address suffix, configuration folder name, XML
		''' root node and configuration file name), one for each service generation.
		''' </summary>
		Public Const ServerAddressPrefix As String = "net.tcp://"
		Public Const ServerAddressSuffixv5 As String = "/GaldeLio.HardwareService5"
		Public Const ServerAddressSuffixv6 As String = "/GaldeLio.HardwareService6"
		Public Const HW_CONFIG_DIR_NAME_V5 As String = "Hardware Service v5"
		Public Const HW_CONFIG_DIR_NAME_V6 As String = "Hardware Service v6"
        Public Const HW_CONFIG_ROOT_NODE_V5 As String = "galdeLio.HardwareService5"
        Public Const HW_CONFIG_ROOT_NODE_V6 As String = "galdeLio.HardwareService6"


        Public Shared ReadOnly Property ProfilePath(ProfileName) As String
			Get
				___BRDebug.EnterMethod()

				' Joins the common application data folder, GaldeLio\Profiles\ and the name. The
				' untyped parameter is turned into text by &, so a Nothing name leaves the path
				' ending in Profiles\. With the name Studio on a default Windows install this
				' gives C:\ProgramData\GaldeLio\Profiles\Studio.
				Dim value = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\GaldeLio\Profiles\" & ProfileName

				___BRDebug.ExitMethod("Profile path is " & value)

				Return value

			End Get
		End Property

		Public Const POSFACTOR As Single = 16383.75F
		Public Const InvalidClientHandle As UInteger = 666666
		Public Const HTTPClientHandleStub As UInteger = 123456
		Public Const MaxDevices As Integer = 1000
		Public Const MaxBmcmDevices As Integer = 10
		Public Const MaxLines As Integer = 100
		Public Const MaxClients As Integer = 256

		''' <summary>
		''' Clamps a value into the TCP port range 0 to 65535 and leaves the ByRef argument
		''' unchanged: -5 gives 0, 70000 gives 65535, and 12542 stays as it is.
		''' </summary>
		Friend Shared Function TCPPortRange(ByRef Value As Integer) As Integer
			If Value < 0 Then
				Return 0
			End If
			If Value > 65535 Then
				Return 65535
			Else
				Return Value
			End If
		End Function

		Public Const ConfigFilenamev5 As String = "HardwareService5.xml"
		Public Const ConfigFilenamev6 As String = "HardwareService6.xml"

		Public Const HardwareServiceName As String = "GaldeLio Hardware Service v6"
		Public Const DefaultPort As Integer = 12542

		Public Const RegistryKey As String = "SOFTWARE\GaldeLio\HardwareService v6"
		''' <summary>
		''' Built from HW_CONFIG_DIR_NAME_V6, so its value is
		''' SOFTWARE\GaldeLio\Profiles\(Shared)\Hardware Service v6. Because it is ReadOnly rather
		''' than Const, it is assigned at run time instead of being compiled in as a literal.
		''' </summary>
		Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\" & HW_CONFIG_DIR_NAME_V6

		Public Const CommandTerminator As String = "|"
		Public Const PacketTerminator As String = vbCr


		Public Const DefaultAeqPort As Integer = 2001
		Public Const AeqCommand As String = "AEQ_RUN:"
		Public Const AeqAck As String = "AEQ_ACK:"

		''' <summary>
		''' Holds the same value as ConfigFilenamev6.
		''' </summary>
		Public Const ConfigFilename As String = "HardwareService6.xml"


		Public Const DefaultHttpPort As Integer = 9180

		Public Shared Sub InitDebug(ByVal customFilePart As String)
			' The debug helper receives the full command line as a list, whose first element is
			' the program path.
			___BRDebug.InitDebug(customFilePart, Environment.GetCommandLineArgs.ToList)
		End Sub

	End Class
End Namespace
