Imports System.Reflection

''' <summary>
''' The rules the WCF jobs rest on: registration keys and handles, UnRegister's address check,
''' client expiry, subscription filtering and the event filter of the patch bay.
''' </summary>
Public Class ClientRuleTests

    ''' <summary>
    ''' The registration key these tests register with; Register answers InvalidRegistrationKey for
    ''' another key.
    ''' </summary>
    Private Const Key As String = "{ECECA602-9DAB-46F8-8E46-62B24AF38E18}"

    ''' <summary>
    ''' The clients the server currently holds, read through the admin state with the shared admin
    ''' password, to see what Register and UnRegister left behind.
    ''' </summary>
    Private Shared Function Clients(ts As TestServer) As List(Of ClientConnectionInfo)
        Return ts.Server.AdminQueryStateObject(HardwareShared.AdminPassword).Clients
    End Function

    <Fact>
    Public Sub RegisterChecksKeyAndReferenceAndReplacesDuplicates()
        Using ts As New TestServer(WcfJobTests.Vnd(301, "2"))
            Dim server = WcfJobTests.Channel(ts, New Connection("raw"))
            Dim handle As UInteger, clientKey As String = ""
            ' Neither a wrong key nor a blank reference registers anything, as the empty client
            ' list right after shows.
            Assert.Equal(HardwareReturnCodeEnum.InvalidRegistrationKey, server.Register("{00000000-0000-0000-0000-000000000000}", "a", handle, clientKey))
            Assert.Equal(HardwareReturnCodeEnum.InvalidParameter, server.Register(Key, " ", handle, clientKey))
            Assert.Empty(Clients(ts))

            Assert.Equal(HardwareReturnCodeEnum.OK, server.Register(Key, "a", handle, clientKey))
            Assert.Equal(1UI, handle)
            Assert.Equal(HardwareReturnCodeEnum.OK, server.Register(Key, "b", handle, ""))
            Assert.Equal(2UI, handle)
            ' The same address with the same reference replaces the first registration.
            Assert.Equal(HardwareReturnCodeEnum.OK, server.Register(Key, "a", handle, ""))
            Assert.Equal(1UI, handle)
            ' Three successful registrations leave two clients, a and b, because the third
            ' replaced the first.
            Assert.Equal({"a", "b"}, Clients(ts).Select(Function(c) c.TheirConnectionReference).OrderBy(Function(r) r))
        End Using
    End Sub

    <Fact>
    Public Sub HandlesTakeTheSmallestFreeNumberUpTo256()
        Using ts As New TestServer(WcfJobTests.Vnd(301, "2"))
            Dim server = WcfJobTests.Channel(ts, New Connection("raw"))
            Dim handle As UInteger
            ' Handles are handed out 1 to 256 in registration order; the 257th registration gets
            ' TooManyClients.
            For i = 1 To 256
                Assert.Equal(HardwareReturnCodeEnum.OK, server.Register(Key, "client " & i, handle, ""))
                Assert.Equal(CUInt(i), handle)
            Next
            Assert.Equal(HardwareReturnCodeEnum.TooManyClients, server.Register(Key, "one too many", handle, ""))

            ' Freeing handle 5 makes the next registration take 5, the smallest free number,
            ' rather than 257.
            Assert.Equal(HardwareReturnCodeEnum.OK, server.UnRegister(5, True))
            Assert.Equal(HardwareReturnCodeEnum.OK, server.Register(Key, "again", handle, ""))
            Assert.Equal(5UI, handle)
        End Using
    End Sub

    <Fact>
    Public Sub UnRegisterChecksTheCallersEndpoint()
        Using ts As New TestServer(WcfJobTests.Vnd(301, "2"))
            ' The owner registers as handle 1 through a connection of its own; other calls from a
            ' different endpoint.
            ts.Connect("owner")
            Dim other = WcfJobTests.Channel(ts, New Connection("other"))
            ' With True, other may not remove the owner's handle 1; handle 2 is held by no one and
            ' is refused either way; with False, handle 1 is removed.
            Assert.Equal(HardwareReturnCodeEnum.NotRegistered, other.UnRegister(1, True))
            Assert.Equal(HardwareReturnCodeEnum.NotRegistered, other.UnRegister(2, False))
            Assert.Single(Clients(ts))
            Assert.Equal(HardwareReturnCodeEnum.OK, other.UnRegister(1, False))
            Assert.Empty(Clients(ts))
        End Using
    End Sub

    <Fact>
    Public Sub ClientsThatStopPingingTimeOut()
        Using ts As New TestServer(WcfJobTests.Vnd(301, "2"))
            Dim silent = ts.Connect("silent"), alive = ts.Connect("alive")
            Assert.Equal(HardwareReturnCodeEnum.OK, silent.RegisterHeartbeatLine(301, 1))
            Dim timedOut As New List(Of Integer)
            ' Collects the handles the server reports through ClientTimedOut.
            AddHandler ts.Server.ClientTimedOut, Sub(s, e) timedOut.Add(e.ClientHandle)
            Dim stale = Clients(ts).Single(Function(c) c.TheirConnectionReference = "silent")
            ' Backdating the last contact by 2.4 minutes keeps the client and 2.6 minutes drops
            ' it, so the limit lies between the two.
            stale.LastCommunicationTime = Date.UtcNow.AddMinutes(-2.4)
            ' CheckClientsAlive is private, so it is called by reflection to run the check at once
            ' and twice in a row.
            Dim check = GetType(HardwareServer).GetMethod("CheckClientsAlive", BindingFlags.NonPublic Or BindingFlags.Instance)

            check.Invoke(ts.Server, Nothing)
            Assert.Equal(2, Clients(ts).Count)
            stale.LastCommunicationTime = Date.UtcNow.AddMinutes(-2.6)
            check.Invoke(ts.Server, Nothing)
            Assert.Equal({"alive"}, Clients(ts).Select(Function(c) c.TheirConnectionReference))
            Assert.Equal({CInt(stale.ClientHandle)}, timedOut)
            Assert.Equal(HardwareLineStateEnum.Clear, alive.GetLineState(301, 1))
        End Using
    End Sub

    <Fact>
    Public Sub SubscriptionsFilterEventsUntilRemoved()
        ' Device 302 is configured with availability 0, so subscribing to it gives
        ' DeviceNotAvailable.
        Using ts As New TestServer(WcfJobTests.Vnd(301, "22") & WcfJobTests.Vnd(302, "2", availability:=0))
            Dim c = ts.Connect(), monitor = ts.Connect("monitor")
            Dim received = WcfJobTests.Events(c), monitored = WcfJobTests.Events(monitor)
            Assert.Equal(HardwareReturnCodeEnum.OK, c.Subscribe(301, 1))
            Assert.Equal(HardwareReturnCodeEnum.AlreadySubscribed, c.Subscribe(301, 1))
            Assert.Equal(HardwareReturnCodeEnum.DeviceNotAvailable, c.Subscribe(302, 1))
            Assert.Equal(HardwareReturnCodeEnum.NotSubscribed, c.Unsubscribe(301, 2))
            Assert.Equal(HardwareReturnCodeEnum.OK, monitor.SubscribeToMonitoring())

            ' Both subscriptions are removed before the line changes, so neither c nor monitor
            ' should receive an event.
            Assert.Equal(HardwareReturnCodeEnum.OK, c.Unsubscribe(301, 1))
            Assert.Equal(HardwareReturnCodeEnum.OK, monitor.UnsubscribeFromMonitoring())
            c.SetHardwareLine(301, 1, HardwareLineStateEnum.Set, TimeSpan.Zero)
            ' A third client still subscribed shows the event went out.
            Dim witness = ts.Connect("witness")
            Dim witnessed = WcfJobTests.Events(witness)
            witness.Subscribe(301, 1)
            ' Waiting for witness to see this change also gives c and monitor time to receive
            ' anything before their lists are checked empty.
            c.SetHardwareLine(301, 1, HardwareLineStateEnum.Clear, TimeSpan.Zero)
            Assert.True(TestServer.WaitFor(Function() WcfJobTests.Has(witnessed, 301, 1)))
            Assert.Empty(received)
            Assert.Empty(monitored)
        End Using
    End Sub

    <Fact>
    Public Sub PatchBayFilterKeepsEventsOfUnlinkedLines()
        Dim ev = Function(device As Integer, line As Integer) New HardwareEvent With {.ServiceDeviceIndex = device, .DeviceLineIndex = line, .NewState = HardwareLineStateEnum.Set}
        Dim link As New PatchBayLink With {.Device1Reference = 301, .Line1Reference = 1, .Device2Reference = 302, .Line2Reference = 2, .Direction = PatchBayLink.DirectionEnum.TwoWay}

        Dim events = New List(Of HardwareEvent) From {ev(301, 1), ev(302, 3), ev(303, 4)}
        ' None of these is a pair of events on both ends of the link, so all three stay.
        HardwareServer.FilterDupsAnd2WayPatchBayEvents(events, New List(Of HardwareEvent), New List(Of PatchBayLink) From {link})
        Assert.Equal(3, events.Count)

        ' Of two simultaneous events on the ends of a two-way link, one survives.
        events = New List(Of HardwareEvent) From {ev(301, 1), ev(302, 2), ev(303, 4)}
        HardwareServer.FilterDupsAnd2WayPatchBayEvents(events, New List(Of HardwareEvent), New List(Of PatchBayLink) From {link})
        Assert.Equal(2, events.Count)
        ' 303/4 survives; which of 301/1 and 302/2 is kept is not checked.
        Assert.Contains(events, Function(e) e.ServiceDeviceIndex = 303)
    End Sub

End Class
