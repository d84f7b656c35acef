Imports System.Net
Imports System.Net.Sockets
Imports System.Xml.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the real server in this process, on a free port, with a profile folder of its own.
''' </summary>
Public NotInheritable Class TestServer
    Implements IDisposable

    Public ReadOnly Property Server As New HardwareServer()
    Public ReadOnly Property Port As Integer
    Public ReadOnly Property HttpPort As Integer
    Public ReadOnly Property ProfileFolder As String
    Public ReadOnly Property ConfigFile As String
    Private ReadOnly _Connections As New List(Of Connection)
    ''' <summary>Channels opened without a Connection: aborted at the end, else their receive loops outlive the test.</summary>
    Public ReadOnly Property Channels As New List(Of ServiceModel.ICommunicationObject)

    ''' <summary>Writes the configuration (or none, for the default one) and starts the server.</summary>
    Public Sub New(Optional devicesXml As String = Nothing, Optional extraXml As String = "")
        Dim root = Path.Combine(Path.GetTempPath(), "galdelio-tests", Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("GALDELIO_PROFILES", root)
        ProfileFolder = Path.Combine(root, "test")
        ConfigFile = Path.Combine(ProfileFolder, "Hardware Service v6", "HardwareService6.xml")
        Port = FreePort()
        HttpPort = FreePort()
        Environment.SetEnvironmentVariable("GALDELIO_HTTP_PORT", HttpPort.ToString())
        Directory.CreateDirectory(Path.GetDirectoryName(ConfigFile))
        File.WriteAllText(ConfigFile,
            $"<galdeLio.HardwareService6><tcpPort>{Port}</tcpPort>{extraXml}<devices>{If(devicesXml, "")}</devices></galdeLio.HardwareService6>")
        Assert.True(Server.StartServer("test"))
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim p = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return p
    End Function

    ''' <summary>A Connection registered with the server, as the other parts make one.</summary>
    Public Function Connect(Optional reference As String = "test client") As Connection
        Dim c As New Connection(reference)
        c.Server.Address = "127.0.0.1"
        c.Server.Port = Port
        Dim result = c.Connect()
        Assert.True(result = HardwareReturnCodeEnum.OK, $"{result}: {c.LastError}")
        _Connections.Add(c)
        Return c
    End Function

    ''' <summary>Waits up to timeoutMs for condition to hold.</summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional timeoutMs As Integer = 5000) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        Loop While sw.ElapsedMilliseconds < timeoutMs
        Return condition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each c In _Connections
            Try
                c.Disconnect()
            Catch
            End Try
        Next
        Channels.ForEach(Sub(channel) channel.Abort())
        Server.StopServer()
        Server.Dispose()
    End Sub
End Class
