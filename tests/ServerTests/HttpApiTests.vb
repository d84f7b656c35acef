Imports System.Net.Http

''' <summary>The HTTP API (HardwareController) under the v5 and v6 bases, and the Swagger page.</summary>
Public Class HttpApiTests

    ''' <summary>A virtual network device 301 with output line 1.</summary>
    Friend Const Vnd As String = "<device><deviceType>4</deviceType><deviceHandle>-1</deviceHandle><deviceReference>301</deviceReference><description>VND</description><availability>1</availability><additionalParameters /><hardwareLines><hardwareLine><lineIndex>1</lineIndex><lineType>2</lineType><description>out</description></hardwareLine></hardwareLines></device>"

    ''' <summary>
    ''' The service root for one base path on the server's HTTP port, ending in a slash so routes
    ''' such as Hardware/ can be appended.
    ''' </summary>
    Friend Shared Function Base(ts As TestServer, basePath As String) As String
        Return $"http://127.0.0.1:{ts.HttpPort}/{basePath}/"
    End Function

    ''' <summary>
    ''' Fails the test on a non-success status, showing the code, then returns the Result string
    ''' from the JSON body; server errors such as DeviceNotAvailable arrive this way inside a
    ''' successful response.
    ''' </summary>
    Private Shared Function Result(response As HttpResponseMessage) As String
        Assert.True(response.IsSuccessStatusCode, response.StatusCode.ToString())
        Return Newtonsoft.Json.Linq.JObject.Parse(response.Content.ReadAsStringAsync().Result).Value(Of String)("Result")
    End Function

    <Fact>
    Public Sub ReadWriteAndPulseLineUnderBothBasesChangeTheServersLine()
        Using ts As New TestServer(Vnd), http As New HttpClient()
            Dim c = ts.Connect()
            ' The same routes answer under both bases, and a change made through one base is read
            ' back through the other.
            Dim v5 = Base(ts, HardwareServer.ServiceBasePathv5) & "Hardware/"
            Dim v6 = Base(ts, HardwareServer.ServiceBasePathv6) & "Hardware/"

            ' WriteLine is accepted as GET here and as POST further down.
            Assert.Equal("OK", Result(http.GetAsync(v5 & "WriteLine?deviceReference=301&lineNumber=1&lineState=Set").Result))
            Assert.Equal(HardwareLineStateEnum.Set, c.GetLineState(301, 1))
            Assert.Equal("Set", Result(http.GetAsync(v6 & "ReadLine?deviceReference=301&lineNumber=1").Result))

            ' A 30 s pulse is long enough for the line to still read Pulse in the checks that
            ' follow.
            Assert.Equal("OK", Result(http.PostAsync(v6 & "PulseLine?deviceReference=301&lineNumber=1&pulseDurationSeconds=30", Nothing).Result))
            Assert.Equal(HardwareLineStateEnum.Pulse, c.GetLineState(301, 1))
            Assert.Equal("Pulse", Result(http.GetAsync(v5 & "ReadLine?deviceReference=301&lineNumber=1").Result))

            Assert.Equal("OK", Result(http.PostAsync(v6 & "WriteLine?deviceReference=301&lineNumber=1&lineState=Clear", Nothing).Result))
            Assert.Equal(HardwareLineStateEnum.Clear, c.GetLineState(301, 1))
            ' Reference 999 is not configured, so the write is refused with DeviceNotAvailable.
            Assert.Equal("DeviceNotAvailable", Result(http.GetAsync(v5 & "WriteLine?deviceReference=999&lineNumber=1&lineState=Set").Result))

            ' CORS: a browser page from elsewhere may call the API
            Dim request As New HttpRequestMessage(HttpMethod.Get, v6 & "ReadLine?deviceReference=301&lineNumber=1")
            ' Sending an Origin header makes the response echo that origin in
            ' Access-Control-Allow-Origin.
            request.Headers.Add("Origin", "http://example.invalid")
            Assert.Contains("http://example.invalid", http.SendAsync(request).Result.Headers.GetValues("Access-Control-Allow-Origin"))
        End Using
    End Sub

    <Fact>
    Public Sub SwaggerPageListsTheApiRoutes()
        Using ts As New TestServer(Vnd), http As New HttpClient()
            Dim page = http.GetStringAsync(Base(ts, HardwareServer.ServiceBasePathv6) & "swagger/ui/index").Result
            ' The page escapes the ampersand in the route, hence &amp; in the expected text.
            Assert.Contains("GET Hardware/ReadLine?deviceReference={deviceReference}&amp;lineNumber={lineNumber}", page)
            Assert.Contains("POST Hardware/PulseLine?", page)
        End Using
    End Sub

End Class
