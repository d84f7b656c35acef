' Routes incoming hardware line events through the configured patch bay, pushes the resulting
' events to connected clients, keeps capped log lists, and starts and stops the DAQ hardware and
' the server. DoPatchBay matches each new event against every link, changes the target line's
' state and collects one generated event per successful change. It appends the original events to
' the output list and then calls itself on the generated events, so chained links cascade.
' UpdateClients sends each callback client its filtered share of the output and then broadcasts
' per-device SignalR groups. StopServer tears everything down in a fixed order: listeners, DAQ,
' devices, clients, service host, and finally the log.
Imports System.Net
Imports System.ServiceModel
Imports System.Threading
Imports Automation.BDaq
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports Serilog
Imports Serilog.Core
Imports Serilog.Events
Imports Owin
Imports Microsoft.Owin.Hosting
Imports Swashbuckle.Application
Imports System.Web.Http
Imports System.Web.Http.Filters
Imports System.Web.Http.Owin
Imports System.Web.Http.Validation
Imports System.Web.Http.Routing
Imports System.Dynamic
Imports System.Net.Http
Imports Namotion.Reflection

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer
    Implements IDisposable

    ''' <summary>
    ''' Only when this is True does TerminateDAQDevices call DaqNaviDevices.TerminateDevices.
    ''' </summary>
    Private _DaqEnabled As Boolean

    ''' <summary>
    ''' Passed into every FilterDupsAnd2WayPatchBayEvents call, including those made in nested
    ''' DoPatchBay calls, so all patch bay passes share the same list.
    ''' </summary>
    Private _patchBayTwoWayLinks As List(Of PatchBayLink)

    ''' <summary>
    ''' Each change to a target line is recorded in changedDevices under its DeviceReference, so a
    ''' device changed by several links appears once. outputEvents collects the originals and,
    ''' through the nested call at the end, every generated event.
    ''' </summary>
    Private Sub DoPatchBay(ByRef newEvents As List(Of HardwareEvent), ByRef changedDevices As Dictionary(Of Integer, DeviceBase), outputEvents As List(Of HardwareEvent))

        If _PatchBay Is Nothing OrElse _PatchBay.Links.Count = 0 OrElse
            newEvents Is Nothing OrElse newEvents.Count = 0 Then
            Return
        End If

        'Add any automated 2-way patch bay "offspring" events to the output events collection.
        'This will leave some events assigned as "duplicate" from 2-way patch events on to be dropped in a bit.
        FilterDupsAnd2WayPatchBayEvents(newEvents, outputEvents, _patchBayTwoWayLinks)

        ' The filter call above can remove every event, so there may be nothing left to patch.
        If Not newEvents.Any Then
            Return
        End If

        Dim patchBayEvents As New List(Of HardwareEvent)

        ' Events are read by index from last to first. None are removed inside this loop; only
        ' their RunThroughPatchBay flag is cleared.
        For i As Integer = newEvents.Count - 1 To 0 Step -1
            Dim ev = newEvents(i)

            ' Events whose flag was already cleared by an earlier pass are passed on unpatched.
            If Not ev.RunThroughPatchBay Then
                Continue For
            End If

            For Each link In _PatchBay.Links
                Dim fDoPatch As Boolean = False

                Dim dv_tp As DeviceBase = Nothing
                Dim l_tp As Line = Nothing

                Dim dv_fp As DeviceBase = Nothing
                Dim l_fp As Line = Nothing

                Dim linenumto As Integer = -1
                Dim linenumfrom As Integer = -1

                'Shoud I actually use the input device line state for the new output state,
                'or just act as a trigger, using the link activation type and destination line?
                '(that would be fully supporting input conditions for 1 and 2-way patch bay output)

                If link.Direction = PatchBayLink.DirectionEnum.TwoWay _
                    AndAlso link.Device2Reference = ev.ServiceDeviceIndex _
                    AndAlso link.Line2Reference = ev.DeviceLineIndex Then

                    dv_tp = _Config.Devices.Where(Function(d) d.DeviceReference = link.Device1Reference).FirstOrDefault
                    dv_fp = _Config.Devices.Where(Function(d) d.DeviceReference = link.Device2Reference).FirstOrDefault

                    linenumto = link.Line1Reference
                    linenumfrom = link.Line2Reference

                    fDoPatch = True
                End If

                ' Any link direction fires from side 1 to side 2, so one-way, pulse, toggle and
                ' inverted links only react to events on their Device1/Line1 pair.
                If Not fDoPatch AndAlso link.Device1Reference = ev.ServiceDeviceIndex AndAlso link.Line1Reference = ev.DeviceLineIndex Then
                    dv_tp = _Config.Devices.Where(Function(d) d.DeviceReference = link.Device2Reference).FirstOrDefault
                    dv_fp = _Config.Devices.Where(Function(d) d.DeviceReference = link.Device1Reference).FirstOrDefault

                    linenumto = link.Line2Reference
                    linenumfrom = link.Line1Reference

                    fDoPatch = True
                End If

                ' A link whose device reference matches no configured device is skipped without
                ' any log entry.
                If Not fDoPatch OrElse dv_tp Is Nothing OrElse dv_fp Is Nothing Then Continue For

                l_tp = dv_tp.Lines.Where(Function(ln) ln.LineIndex = linenumto).FirstOrDefault
                l_fp = dv_fp.Lines.Where(Function(ln) ln.LineIndex = linenumfrom).FirstOrDefault

                ' Both line indexes must exist on their devices, otherwise the link is skipped.
                If l_tp Is Nothing OrElse l_fp Is Nothing Then
                    Continue For
                End If

                'Only process patch bay links if the link activation type is 'Constrained'
                'and the constraint line in the "from" device is set (if specified)
                'Otherwise, process links whether contraint line is on or not 
                ' (traditional behaviour)
                If link.ActivationType = PatchBayLink.ActivationTypeEnum.Constrained Then
                    ' For constrained links, the activation device and line must both exist and
                    ' the line must be in the Set state; Pulse or Flash do not count, and a
                    ' missing device or line skips the link.
                    Dim cDev = _Config.Devices _
                        .Where(Function(d) d.DeviceReference = link.ActivationDeviceIndex) _
                        .FirstOrDefault
                    If cDev Is Nothing Then Continue For

                    Dim cLine = cDev.Lines.Where(Function(ln) ln.LineIndex = link.ActivationLineNumber).FirstOrDefault
                    If cLine Is Nothing OrElse cLine.State <> HardwareLineStateEnum.Set Then
                        Continue For
                    End If
                End If

                'Determine the event to add to the patchbay queue based on the
                '1-way or 2-way link direction and the "to-from" parameters

                Dim l As New HardwareEvent
                ' l is a candidate event for the target line, used only to run through the
                ' duplicate filter. The event actually queued is rebuilt from the device and line
                ' after ChangeLineState succeeds.
                l.ServiceDeviceIndex = dv_tp.DeviceReference
                l.DeviceLineIndex = l_tp.LineIndex

                l.IsOn = ev.IsOn
                l.WasOn = ev.WasOn

                l.PreviousState = ev.PreviousState
                l.NewState = ev.NewState
                l.Line = l_tp

                ' Wrapped in a one-item list so the filter can remove it; an empty list afterwards
                ' means the change is suppressed.
                Dim outputEvent As New List(Of HardwareEvent) From {l}

                Select Case link.Direction
                    Case PatchBayLink.DirectionEnum.OneWay
                        'No patching back from output
                        FilterDupsAnd2WayPatchBayEvents(outputEvent, outputEvents, _patchBayTwoWayLinks)
                        If Not outputEvent.Any Then
                            Continue For
                        End If

                        ' The target copies the event's IsOn and NewState. Only a True return from
                        ' ChangeLineState queues a follow-on event and marks the device changed.
                        If dv_tp.ChangeLineState(l_tp, ev.IsOn, ev.NewState, HWStateChange.LineStateChangeSourceEnum.PatchBay, l_fp.ChangeInfo.SourceData, Nothing, False) Then
                            Dim dbs As String = $"Patching ""{dv_fp.Description}"" line {l_fp.Description} ({l_fp.State}) to ""{dv_tp.Description}"" line {l_tp.Description}"
                            dbs.Append(DebugMode.Info, DebugIndent.Level0)

                            patchBayEvents.Add(New HardwareEvent(dv_tp, l_tp, _ServerInfo))
                            changedDevices(dv_tp.DeviceReference) = dv_tp

                            ' A pulsing source hands its end time to the target so both pulses end
                            ' together.
                            If l_fp.State = HardwareLineStateEnum.Pulse Then l_tp.PulseEnd = l_fp.PulseEnd
                        End If

                        Continue For

                    Case PatchBayLink.DirectionEnum.TwoWay
                        'Patching back tp the originating from device is prevented by 'filterDups'
                        FilterDupsAnd2WayPatchBayEvents(outputEvent, outputEvents, _patchBayTwoWayLinks)
                        If Not outputEvent.Any Then
                            Continue For
                        End If

                        ' Two-way links are handled the same as one-way links. The difference lies
                        ' only in the side-2 matching above and in what the filter lets through.
                        If dv_tp.ChangeLineState(l_tp, ev.IsOn, ev.NewState, HWStateChange.LineStateChangeSourceEnum.PatchBay, l_fp.ChangeInfo.SourceData, Nothing, False) Then
                            Dim dbs As String = $"Patching ""{dv_fp.Description}"" line {l_fp.Description} ({l_fp.State}) to ""{dv_tp.Description}"" line {l_tp.Description}"
                            dbs.Append(DebugMode.Info, DebugIndent.Level0)

                            patchBayEvents.Add(New HardwareEvent(dv_tp, l_tp, _ServerInfo))
                            changedDevices(dv_tp.DeviceReference) = dv_tp

                            If l_fp.State = HardwareLineStateEnum.Pulse Then l_tp.PulseEnd = l_fp.PulseEnd
                        End If

                        Continue For

                    ' Fires only when the source line is Flash, Pulse or Set and either the
                    ' event's new state is Flash or the source is on. Otherwise nothing happens
                    ' and the loop moves to the next link.
                    Case PatchBayLink.DirectionEnum.OneWayPulse

                        Select Case l_fp.State
                            Case HardwareLineStateEnum.Flash, HardwareLineStateEnum.Pulse, HardwareLineStateEnum.Set
                                'At this point, (in the original plan) constrained patchbay would have been processed already

                                If ev.NewState = HardwareLineStateEnum.Flash Or l_fp.IsOn Then

                                    ' The target is forced into Pulse with a one-second end time.
                                    ' If the source is itself pulsing, that end time is replaced
                                    ' below with the source's end time after a successful change.
                                    l_tp.PulseEnd = DateTime.UtcNow.AddSeconds(1)

                                    FilterDupsAnd2WayPatchBayEvents(outputEvent, outputEvents, _patchBayTwoWayLinks)
                                    If Not outputEvent.Any Then
                                        Continue For
                                    End If
                                    If dv_tp.ChangeLineState(l_tp, True, HardwareLineStateEnum.Pulse, HWStateChange.LineStateChangeSourceEnum.PatchBay, l_fp.ChangeInfo.SourceData, Nothing, False) Then

                                        Dim dbs As String = $"Patching ""{dv_fp.Description}"" line {l_fp.Description} ({l_fp.State}) to ""{dv_tp.Description}"" line {l_tp.Description}"
                                        dbs.Append(DebugMode.Info, DebugIndent.Level0)

                                        patchBayEvents.Add(New HardwareEvent(dv_tp, l_tp, _ServerInfo))
                                        changedDevices(dv_tp.DeviceReference) = dv_tp

                                        If l_fp.State = HardwareLineStateEnum.Pulse Then l_tp.PulseEnd = l_fp.PulseEnd
                                    End If

                                    Continue For

                                End If
                        End Select

                    ' Each qualifying source activation flips the target line. Clear becomes Set
                    ' and on; Set, Pulse or Flash become Clear and off. Any other target state
                    ' leaves newstate and isOn at their default values.
                    Case PatchBayLink.DirectionEnum.OneWayToggle
                        Select Case l_fp.State
                            Case HardwareLineStateEnum.Flash, HardwareLineStateEnum.Pulse, HardwareLineStateEnum.Set
                                'At this point, (in the original plan) constrained patchbay would have been processed already

                                If ev.NewState = HardwareLineStateEnum.Flash Or l_fp.IsOn Then

                                    Dim newstate As HardwareLineStateEnum
                                    Dim isOn As Boolean

                                    Select Case l_tp.State
                                        Case HardwareLineStateEnum.Flash 'Just set the state.  Toggle Mode doesn't play well with Flash
                                            newstate = HardwareLineStateEnum.Clear
                                            isOn = False
                                        Case HardwareLineStateEnum.Pulse 'Just set the state (not sure if this should restart) lets see how it goes
                                            newstate = HardwareLineStateEnum.Clear
                                            isOn = False
                                        Case HardwareLineStateEnum.Set 'Set this to clear mode
                                            newstate = HardwareLineStateEnum.Clear
                                            isOn = False
                                        Case HardwareLineStateEnum.Clear 'Set this to set mode
                                            newstate = HardwareLineStateEnum.Set
                                            isOn = True
                                    End Select

                                    ' The candidate event carries the toggled state, so the filter
                                    ' judges the state that will actually be applied.
                                    l.NewState = newstate

                                    FilterDupsAnd2WayPatchBayEvents(outputEvent, outputEvents, _patchBayTwoWayLinks)
                                    If Not outputEvent.Any Then
                                        Continue For
                                    End If
                                    If dv_tp.ChangeLineState(l_tp, isOn, newstate, HWStateChange.LineStateChangeSourceEnum.PatchBay, l_fp.ChangeInfo.SourceData, Nothing, False) Then
                                        Dim dbs As String = $"Patching ""{dv_fp.Description}"" line {l_fp.Description} ({l_fp.State}) to ""{dv_tp.Description}"" line {l_tp.Description}"
                                        dbs.Append(DebugMode.Info, DebugIndent.Level0)

                                        patchBayEvents.Add(New HardwareEvent(dv_tp, l_tp, _ServerInfo))
                                        changedDevices(dv_tp.DeviceReference) = dv_tp

                                        If l_fp.State = HardwareLineStateEnum.Pulse Then l_tp.PulseEnd = l_fp.PulseEnd
                                    End If

                                    Continue For

                                End If
                        End Select

                    ' The target takes the opposite of the source: a Set source clears the target,
                    ' and a source whose state equals 0 sets it. Any other source state, such as
                    ' Pulse or Flash, changes nothing. This branch does not call the filter or
                    ' copy pulse end times.
                    Case PatchBayLink.DirectionEnum.OneWayInverted
                        If l_fp.State = HardwareLineStateEnum.Set Then

                            'at this point, l_fp is set, in that the source port line is in a "set" state

                            If dv_tp.ChangeLineState(l_tp, False, HardwareLineStateEnum.Clear, HWStateChange.LineStateChangeSourceEnum.PatchBay, l_fp.ChangeInfo.SourceData, Nothing, False) Then
                                Dim dbs As String = $"Patching ""{dv_fp.Description}"" line {l_fp.Description} ({l_fp.State}) to ""{dv_tp.Description}"" line {l_tp.Description} (inverted)"
                                dbs.Append(DebugMode.Info, DebugIndent.Level0)

                                patchBayEvents.Add(New HardwareEvent(dv_tp, l_tp, _ServerInfo))
                                changedDevices(dv_tp.DeviceReference) = dv_tp
                            End If

                        ElseIf l_fp.State = 0 Then

                            If dv_tp.ChangeLineState(l_tp, True, HardwareLineStateEnum.Set, HWStateChange.LineStateChangeSourceEnum.PatchBay, l_fp.ChangeInfo.SourceData, Nothing, False) Then
                                Dim dbs As String = $"Patching ""{dv_fp.Description}"" line {l_fp.Description} ({l_fp.State}) to ""{dv_tp.Description}"" line {l_tp.Description} (inverted)"
                                dbs.Append(DebugMode.Info, DebugIndent.Level0)

                                patchBayEvents.Add(New HardwareEvent(dv_tp, l_tp, _ServerInfo))
                                changedDevices(dv_tp.DeviceReference) = dv_tp
                            End If

                        End If

                        Continue For

                End Select


            Next

            ' Cleared after all links have been tried, so this event is not patched again when it
            ' flows through later passes.
            ev.RunThroughPatchBay = False
        Next i

        ' Originals go to the output before their generated events, which are appended by the
        ' nested call.
        outputEvents.AddRange(newEvents)

        If patchBayEvents.Any Then
            ' Generated events are patched in turn, so A→B→C chains propagate one hop per call.
            ' The nesting stops once a pass produces no successful line change.
            DoPatchBay(patchBayEvents, changedDevices, outputEvents)
        End If

    End Sub

    ''' <summary>
    ''' Under a lock on the server instance, the client's log list is replaced by a new list holding
    ''' only the 200 newest entries by Timestamp. With 201 entries, the oldest is dropped, and any
    ''' reference kept to the old list no longer sees updates.
    ''' </summary>
    Friend Overloads Sub AddClientLogEntry(ByRef client As ClientConnectionInfo, text As String, status As HardwareServerLogEntry.StatusEnum)

        SyncLock Me  'Just in case

            client.LogEvents.Add(New HardwareServerLogEntry(text, status, Nothing))
            client.LogEvents = client.LogEvents.OrderByDescending(Function(c) c.Timestamp).Take(200).ToList

        End SyncLock
    End Sub

    ''' <summary>
    ''' Same 200-entry cap as the client log, but the text is also written to debug output and the
    ''' entry records which client it came from.
    ''' </summary>
    Friend Overloads Sub AddServerLogEntry(ByRef client As ClientConnectionInfo, text As String, status As HardwareServerLogEntry.StatusEnum)

        SyncLock Me  'Just in case

            Append2(DebugMode.Info, text)

            Me.LogEvents.Add(New HardwareServerLogEntry(text, status, client))
            Me.LogEvents = Me.LogEvents.OrderByDescending(Function(c) c.Timestamp).Take(200).ToList

        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns early if the list is null or its first element is Nothing.
    ''' </summary>
    Private Sub UpdateClients(ByRef events As List(Of HardwareEvent))

        If events Is Nothing OrElse events.FirstOrDefault Is Nothing Then
            Return
        End If

        Try
            Dim clientEvents As List(Of HardwareEvent)
            Dim msg As String

            ' Every client and every group broadcast works from this one snapshot of the list
            ' contents.
            Dim evCopy As New List(Of HardwareEvent)

            evCopy.AddRange(events)
            For idx As Integer = 0 To _Clients.Count - 1

                'we now only transmit "All" if requested
                If _Clients(idx).SubscribesToMonitoring Then
                    ' Monitoring subscribers get every event. Others get only events on lines they
                    ' subscribe to, and a client with no matching events is skipped.
                    clientEvents = evCopy
                Else
                    clientEvents = evCopy.Where(Function(e) _Clients(idx).SubscribesToLine(e.ServiceDeviceIndex, e.DeviceLineIndex)).ToList
                End If

                If clientEvents.FirstOrDefault Is Nothing Then Continue For

                Try

                    If clientEvents.Count = 1 Then
                        Dim lev = clientEvents.First
                        msg = $"Sending Device {lev.ServiceDeviceIndex} line {lev.DeviceLineIndex} ({lev.NewState}) to " & _Clients(idx).IPEndpoint.Address.ToString & ":" & _Clients(idx).IPEndpoint.Port.ToString & " Connection Reference:" & _Clients(idx).TheirConnectionReference
                        msg.Append(DebugMode.Errr, DebugIndent.Level0)
                    Else
                        msg = "Sending " & CStr(clientEvents.Count) & " events to " & _Clients(idx).IPEndpoint.Address.ToString & ":" & _Clients(idx).IPEndpoint.Port.ToString & " Connection Reference:" & _Clients(idx).TheirConnectionReference
                        msg.Append(DebugMode.Errr, DebugIndent.Level0)
                    End If

                    _Clients(idx).Callback.HardwareEvents(_Clients(idx).ClientIdKey, clientEvents)
                    ' Updated only after a successful callback, so a client that only receives
                    ' events still counts as active for inactivity timeouts.
                    _Clients(idx).LastCommunicationTime = DateTime.UtcNow 'let the client connection follow normal inactivity termination rules

                    msg = $"Sent {clientEvents.Count} events OK"
                    msg.Append(DebugMode.Errr, DebugIndent.Level0)

                Catch ex As Exception

                    msg = "Error sending events to " & _Clients(idx).IPEndpoint.Address.ToString & " : " & ex.Message
                    msg.Append(DebugMode.Errr, DebugIndent.Level0)

                    ' A failing client is reported through ClientCommunicationError and stays in
                    ' _Clients. The loop continues with the next client.
                    RaiseEvent ClientCommunicationError(Me, New HardwareRequestEventArgs(_Clients(idx).IPEndpoint, _Clients(idx).ClientHandle, ex.Message))

                    ' Equals is used to decide whether the client is already in _BadClients, so a
                    ' client that fails repeatedly is added once.
                    Dim fFoundClient As Boolean = False

                    For Each badClient In _BadClients
                        If badClient.Equals(_Clients(idx)) Then
                            fFoundClient = True
                            Exit For
                        End If
                    Next
                    If fFoundClient = False Then _BadClients.Add(_Clients(idx))
                End Try


            Next

            'Group-addressed clients: events are sent to the SignalR group of each device
            Dim callback = GlobalHost.ConnectionManager.GetHubContext(Of HardcoreManager, IHardwareCallback)()

            ' Events are grouped by ServiceDeviceIndex, and each group goes to the SignalR group
            ' named by that index's invariant string, with an empty client key. This ignores
            ' per-client line subscriptions. The grouping may run in parallel, but the For Each
            ' body sends the groups one at a time.
            For Each item In (From ev In evCopy
                              Group ev By deviceReference = ev.ServiceDeviceIndex Into Group).AsParallel

                callback.Clients.Group(ModGeneral.ToInvariantString(item.deviceReference)).HardwareEvents("", item.Group.ToList)
            Next


        Catch ex As Exception
            ' Any exception outside the per-client try, including one from the group broadcast, is
            ' only logged and ends the update.
            Dim msg As String = "Error updating clients: " & ex.Message & ":" & ex.StackTrace
            msg.Append(DebugMode.Errr, DebugIndent.Level0)
        End Try

    End Sub

    Private Sub InitialiseDAQDevices()

        EnterMethod()
        Dim msg As String
        ' Devices are handed to DAQNavi only when the driver is available; otherwise only a log
        ' line is written.
        If DaqTester.IsDaqAvailable Then

            msg = "Advantech DAQNavi is available"
            msg.Append(DebugMode.Info, DebugIndent.Level0)

            DaqNaviDevices.InitialiseDevices(_Config.Devices.ToArray)
        Else
            msg = "Advantech DAQNavi is not available"
            msg.Append(DebugMode.Info, DebugIndent.Level0)
        End If

        ExitMethod()
    End Sub

    Private Sub TerminateDAQDevices()

        EnterMethod()
        ' Only the flag decides whether DaqNaviDevices.TerminateDevices is called.
        If _DaqEnabled Then
            DaqNaviDevices.TerminateDevices()
        End If

        ExitMethod()
    End Sub

    Public Function StopServer() As Boolean Implements IHardwareServer.StopServer

        EnterMethod()

        Dim result As Boolean
        Dim msg As String

        Try
            Console.WriteLine("Stopping server...")

            ' Cleared first, so request handling stops before any listener or device is torn down.
            _IsActive = False 'stops new requests being processed

            '********************************************************************************
            'Originally implemented with hardware usb disconnect debugging in mind,
            'Shuts down all hubs.  Don't want to make it publically available (yet), as it's a pretty nuclear option.
            '(eat up too much processing power to bother with individual clients)

            ShutdownHttpListenerv5()
            ShutdownHttpListenerv6()

            '********************************************************************************

            _StoppedEvent?.WaitOne()

            ' The wait on _StoppedEvent just above has no timeout, so shutdown blocks here until
            ' it is signalled, unless it is Nothing.
            msg = "Terminating DAQ Devices"
            msg.Append(DebugMode.Info, DebugIndent.Level0)
            TerminateDAQDevices()

            'Next step is to wind down connections to devices
            msg = "Closing Devices"
            msg.Append(DebugMode.Info, DebugIndent.Level0)

            ' Null entries in the device list are skipped, and a device without a Logger is closed
            ' without a log line.
            For Each d In From dv In _Config.Devices Where dv IsNot Nothing
                d.Close()
                d.Logger?.Information("(Service stopped)")
            Next

            'We need to inform clients that the service is terminating
            msg = "Informing clients of service termination"
            msg.Append(DebugMode.Info, DebugIndent.Level0)
            ' Each client's failure is caught separately, so one unreachable client does not stop
            ' the others being told.
            For Each c In _Clients
                Try
                    c.Callback.ServiceTerminating()
                Catch ex As Exception
                    msg = "Error informing client of termination: " & ex.Message
                    msg.Append(DebugMode.Info, DebugIndent.Level0)
                End Try
            Next

            ' Clients are dropped without being closed individually once the notification attempts
            ' are done.
            _Clients?.Clear()

            Dim callback = GlobalHost.ConnectionManager.GetHubContext(Of HardcoreManager, IHardwareCallback)()

            ' Notifies every SignalR connection, not only those in device groups.
            callback.Clients.All.ServiceTerminating()

            ' Cleared under _SrClientsLock, the same lock object that other access to _SrClients
            ' can use.
            SyncLock _SrClientsLock
                _SrClients.Clear()
            End SyncLock


            msg = "Closing service..."
            msg.Append(DebugMode.Info, DebugIndent.Level0)
            ' The service host is closed last, after devices and clients.
            _ServiceHost?.Close()

            result = True

        Catch ex As Exception
            ' An exception at any step skips the remaining steps and makes the result False.
            msg = "Error stopping server: " & ex.Message & ", StackTrace: " & ex.StackTrace
            msg.Append(DebugMode.Info, DebugIndent.Level0)
            result = False
        Finally
            ' Runs on both paths. Serilog's CloseAndFlush writes out buffered events and resets
            ' the static Log.Logger, so later Log calls in this process write nothing.
            Log.CloseAndFlush()
        End Try

        ' Printed even when stopping failed; only the return value tells the caller whether it
        ' succeeded.
        Console.WriteLine("Server stopped")
        ExitMethod()
        Return result

    End Function

End Class
