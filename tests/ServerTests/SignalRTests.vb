Imports System.Collections.Concurrent
Imports Microsoft.AspNet.SignalR.Client

''' <summary>The SignalR hub HardcoreManager, used as an HTTP client uses it.</summary>
Public Class SignalRTests

    ''' <summary>
    ''' Blocks on the hub call's Result, so a failed call surfaces as an exception in the test
    ''' instead of being lost.
    ''' </summary>
    Private Shared Function Invoke(Of T)(proxy As IHubProxy, method As String, ParamArray args As Object()) As T
        Return proxy.Invoke(Of T)(method, args).Result
    End Function

    <Fact>
    Public Sub HubClientRegistersSubscribesReceivesEventsAndSetsLines()
        Using ts As New TestServer(HttpApiTests.Vnd),
              hub As New HubConnection(HttpApiTests.Base(ts, HardwareServer.ServiceBasePathv6))
            Dim proxy = hub.CreateHubProxy("HardcoreManager")
            Dim events As New ConcurrentQueue(Of HardwareEvent)
            ' The handler is registered before Start, and it queues every event of each push; the
            ' key argument is ignored.
            proxy.On(Of String, List(Of HardwareEvent))("HardwareEvents", Sub(key, evs) evs.ForEach(AddressOf events.Enqueue))
            hub.Start().Wait()

            ' A wrong registration key is refused before the valid one is tried.
            Assert.Equal(HardwareReturnCodeEnum.InvalidRegistrationKey, Invoke(Of ClientRegistrationResult)(proxy, "RegisterHttp", "wrong key").Result)
            Dim registration = Invoke(Of ClientRegistrationResult)(proxy, "RegisterHttp", "{ECECA602-9DAB-46F8-8E46-62B24AF38E18}")
            Assert.Equal(HardwareReturnCodeEnum.OK, registration.Result)
            ' A line cannot be set before SubscribeHttp is called for its device; this returns
            ' NotSubscribed instead.
            Assert.Equal(HardwareReturnCodeEnum.NotSubscribed, Invoke(Of HardwareReturnCodeEnum)(proxy, "SetHardwareLineHttp", 301, 1, HardwareLineStateEnum.Set, 0))
            Assert.Equal(HardwareReturnCodeEnum.OK, Invoke(Of HardwareReturnCodeEnum)(proxy, "SubscribeHttp", 301))

            ' A change made by a net.tcp client reaches the hub client as a line event
            Dim c = ts.Connect()
            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(301, 1, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Assert.True(TestServer.WaitFor(Function() events.Any(Function(e) e.ServiceDeviceIndex = 301 AndAlso e.DeviceLineIndex = 1 AndAlso e.NewState = HardwareLineStateEnum.Set)))

            Assert.Equal(HardwareReturnCodeEnum.OK, Invoke(Of HardwareReturnCodeEnum)(proxy, "SetHardwareLineHttp", 301, 1, HardwareLineStateEnum.Clear, 0))
            Assert.Equal(HardwareLineStateEnum.Clear, c.GetLineState(301, 1))
            Assert.Equal(HardwareLineStateEnum.Clear, Invoke(Of HardwareLineStateEnum)(proxy, "GetLineStateHttp", 301, 1))
            ' Ping takes the handle returned at registration, converted to UInteger.
            Assert.Equal(HardwareReturnCodeEnum.OK, Invoke(Of HardwareReturnCodeEnum)(proxy, "Ping", CUInt(registration.ClientHandle)))

            Assert.Equal(HardwareReturnCodeEnum.OK, Invoke(Of HardwareReturnCodeEnum)(proxy, "UnregisterHttp"))
            ' After UnregisterHttp, reading a line gives Invalid rather than its state.
            Assert.Equal(HardwareLineStateEnum.Invalid, Invoke(Of HardwareLineStateEnum)(proxy, "GetLineStateHttp", 301, 1))
        End Using
    End Sub

End Class
