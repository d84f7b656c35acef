Imports System.Net

''' <summary>Scripts run by the server: startup, global line-change and line scripts with their host objects.</summary>
Public Class ScriptTests

    ''' <summary>
    ''' Each Helper HTTP call holds a pool thread while it waits; servers started earlier in this
    ''' test process hold others, and Mono adds pool threads slowly.
    ''' </summary>
    Shared Sub New()
        Threading.ThreadPool.SetMinThreads(32, 32)
    End Sub

    ''' <summary>A local HTTP server that records each request as "METHOD /path".</summary>
    Private NotInheritable Class Recorder
        Implements IDisposable
        Public ReadOnly Url As String = $"http://127.0.0.1:{TestServer.FreePort()}/"
        Private ReadOnly _Listener As New HttpListener()
        Private ReadOnly _Requests As New List(Of String)

        Public Sub New()
            _Listener.Prefixes.Add(Url)
            _Listener.Start()
            _Listener.BeginGetContext(AddressOf Received, Nothing)
        End Sub

        ''' <summary>Records one request and waits for the next without a thread of its own, so nothing outlives the listener.</summary>
        Private Sub Received(result As IAsyncResult)
            Try
                Dim ctx = _Listener.EndGetContext(result)
                _Listener.BeginGetContext(AddressOf Received, Nothing)
                SyncLock _Requests
                    _Requests.Add($"{ctx.Request.HttpMethod} {ctx.Request.Url.AbsolutePath}")
                End SyncLock
                ' One request per connection.
                ctx.Response.KeepAlive = False
                ctx.Response.Close()
            Catch
            End Try
        End Sub

        Public Function Count(request As String) As Integer
            SyncLock _Requests
                Return _Requests.Where(Function(r) r = request).Count()
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _Listener.Close()
        End Sub
    End Class

    <Fact>
    Public Sub LineScriptSetThroughSetHardwareConfigWritesAnotherLine()
        Using ts As New TestServer(DaqBoard.DeviceXml())
            Dim c = ts.Connect()
            Dim config = WcfJobTests.Channel(ts, New Connection("config"))
            Dim hw = config.QueryHardware3()
            hw.Devices.Single(Function(d) d.DeviceReference = DaqBoard.Ref).Lines.Single(Function(l) l.LineIndex = 1).Script =
                "if (Context.State == HardwareLineStateEnum.Set) { Hardware.WriteLine(Context.DeviceReference, 9, HardwareLineStateEnum.Set); Hardware.PulseLine(Context.DeviceReference, 10, 0.6); }"
            Assert.Equal(HardwareReturnCodeEnum.OK, config.SetHardwareConfig(hw))

            DaqBoard.SetInputs(1)
            Assert.True(DaqBoard.WaitForLine(c, 9, HardwareLineStateEnum.Set))
            Assert.True(TestServer.WaitFor(Function() DaqBoard.OutputIsOn(9)))
            ' A fractional pulse length.
            Assert.True(DaqBoard.WaitForLine(c, 10, HardwareLineStateEnum.Pulse))
            Assert.True(DaqBoard.WaitForLine(c, 10, HardwareLineStateEnum.Clear))
        End Using
    End Sub

    ''' <summary>
    ''' The startup script runs once; the global script runs once per change, and for a change a
    ''' script made only when alwaysRunGlobalLineChangeScript is set; a line script runs once per change.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ScriptsRunOncePerChangeWithTheirHostObjects(alwaysRun As Boolean)
        Using http As New Recorder()
            Dim scripts = $"<enableStartupScript>true</enableStartupScript><startupScript>Debug.WriteLine('started'); if (String.Equals('a', 'A', StringComparison.OrdinalIgnoreCase)) Helper.SendHttpPost('{http.Url}startup');</startupScript>" &
                $"<enableGlobalLineChangeScript>true</enableGlobalLineChangeScript><alwaysRunGlobalLineChangeScript>{alwaysRun}</alwaysRunGlobalLineChangeScript>" &
                $"<globalLineChangeScript>Helper.SendHttpGet('{http.Url}global/' + Context.LineNumber);</globalLineChangeScript>"
            Dim device = DaqBoard.DeviceXml().Replace("<description>L1</description>",
                $"<description>L1</description><script>Helper.Wait(10); if (Helper.SendHttpGet('{http.Url}line').Succeeded) Hardware.WriteLine({DaqBoard.Ref}, 9, Hardware.ReadLine({DaqBoard.Ref}, 1));</script>")
            Using ts As New TestServer(device, scripts)
                Dim c = ts.Connect()
                Assert.True(TestServer.WaitFor(Function() http.Count("POST /startup") = 1))

                DaqBoard.SetInputs(1)
                Assert.True(DaqBoard.WaitForLine(c, 9, HardwareLineStateEnum.Set))
                Assert.True(TestServer.WaitFor(Function() http.Count("GET /global/9") = If(alwaysRun, 1, 0) AndAlso http.Count("GET /global/1") = 1))
                Threading.Thread.Sleep(500)
                Assert.Equal({1, 1, If(alwaysRun, 1, 0), 1}, {http.Count("POST /startup"), http.Count("GET /line"), http.Count("GET /global/9"), http.Count("GET /global/1")})
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GeneratedLinkScriptActsAsTheLink()
        Dim link As New PatchBayLink With {.Device1Reference = DaqBoard.Ref, .Line1Reference = 1, .Device2Reference = DaqBoard.Ref, .Line2Reference = 11,
            .Direction = PatchBayLink.DirectionEnum.OneWayPulse, .ActivationType = PatchBayLink.ActivationTypeEnum.Constrained, .ActivationDeviceIndex = DaqBoard.Ref, .ActivationLineNumber = 2}
        Dim script = New XElement("globalLineChangeScript", link.ToScript(True)).ToString()
        Using ts As New TestServer(DaqBoard.DeviceXml(), "<enableGlobalLineChangeScript>true</enableGlobalLineChangeScript>" & script)
            Dim c = ts.Connect()
            DaqBoard.SetInputs(2)
            DaqBoard.SetInputs(3)
            Assert.True(DaqBoard.WaitForLine(c, 11, HardwareLineStateEnum.Pulse))
            Assert.True(DaqBoard.WaitForLine(c, 11, HardwareLineStateEnum.Clear))
        End Using
    End Sub

End Class
