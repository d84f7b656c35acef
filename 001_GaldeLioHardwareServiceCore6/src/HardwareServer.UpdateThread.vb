Imports System.ServiceModel
Imports GaldeLio.Common6.ExceptionHandling
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.HardwareServiceCore6.Configuration
Imports System.Web.Http
Imports System.IO.Ports
Imports PIEHidDotNet
Imports System.ServiceModel.Description
Imports GaldeLio.Common6
Imports System.Net.Http
Imports System.Threading

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

#Region "Private members"
    Private _IsActive As Boolean
    Private _StoppedEvent As ManualResetEvent
    Private _ActiveDevices As List(Of DeviceBase)
    Private _flashingAreOn As Boolean
    Private _changedDevices As Dictionary(Of Integer, DeviceBase)
#End Region

#Disable Warning IDE0051
    Private Sub UpdateThreadEx()
        EnterMethod(DebugMode.ReadWrite)
        Dim properties As New Dictionary(Of String, Double)
        Dim setCount As Double
        Dim clearCount As Double
        ' The startup script runs once, after the first hardware pass and while the mutex is held.
        Dim startupScriptPending As Boolean = (_Config.EnableStartupCompleteScript AndAlso Not String.IsNullOrWhiteSpace(_Config.StartupCompleteScript))
        Dim aCheckTime As Date = Date.UtcNow.AddSeconds(30)
        Do Until Not _IsActive
            ' The sleep comes before the activity check, so a stop request can take up to _Latency
            ' ms to be noticed.
            Threading.Thread.Sleep(_Latency)
            If Not _IsActive Then
                Exit Do
            End If
            ' The mutex covers the hardware pass, the scripts and the client updates. Metrics are
            ' recorded after it is released.
            WaitForMutex()
            Dim eventsEx As List(Of HardwareEvent) = UpdateHardwareExAllEvents()
            If _IsActive Then
                If startupScriptPending Then
                    startupScriptPending = False
                    RunStartupScript()
                End If
            End If
            If _IsActive Then
                If eventsEx.Count <> 0 Then
                    RunScripts(eventsEx)
                    For Each newEvent As HardwareEvent In eventsEx
                        Console.WriteLine($"Updating client with event Device {newEvent.ServiceDeviceIndex} Line {newEvent.DeviceLineIndex} state {newEvent.NewState}")
                    Next
                    UpdateClients(eventsEx)
                End If
            End If
            ReleaseMutex()
            If eventsEx.Count <> 0 Then
                properties.Clear()
                clearCount = 0.0R
                setCount = 0.0R
                For Each lineEvent In eventsEx
                    If lineEvent.LineType = HardwareLineTypeEnum.Input Then
                        ' Only Clear-to-Set and Set-to-Clear changes on inputs are counted.
                        ' Changing states and output lines add nothing. For 3 sets and 2 clears,
                        ' totalCount is 5.
                        If lineEvent.NewState = HardwareLineStateEnum.Set AndAlso lineEvent.PreviousState = HardwareLineStateEnum.Clear Then
                            setCount += 1.0
                        ElseIf lineEvent.NewState = HardwareLineStateEnum.Clear AndAlso lineEvent.PreviousState = HardwareLineStateEnum.[Set] Then
                            clearCount += 1.0
                        End If
                    End If
                Next
                properties.Add("setCount", setCount)
                properties.Add("clearCount", clearCount)
                properties.Add("totalCount", setCount + clearCount)
                MetricsWatcher.TrackEvent("InputLinesChanged", Nothing, properties)
            End If
            If Date.Compare(aCheckTime, Date.UtcNow) <= 0 Then
                CheckClientsAlive()
                ' The client liveness check is rescheduled 30 s after each run.
                aCheckTime = Date.UtcNow.AddSeconds(30)
            End If
            If Not _IsActive Then
                Exit Do
            End If
        Loop
        ' This is signalled only after the loop exits, so a waiter knows no further pass will
        ' start.
        _StoppedEvent.[Set]()
        ExitMethod(DebugMode.ReadWrite)
    End Sub

    ''' <summary>
    ''' ServiceDevice reading on a passive thread
    ''' </summary>
    ''' <returns></returns>
    Private Function UpdateHardwareExAllEvents() As List(Of HardwareEvent)
        Dim milliSeconds As Integer
        Dim TheTime As Date = Now
        milliSeconds = TheTime.Millisecond

        ' Lights are on for 0-249 ms and 500-749 ms of each second and off otherwise, so flashing
        ' runs at 2 Hz with 250 ms phases. At 600 ms they are on; at 300 ms they are off. Every
        ' device gets the same phase in one pass.
        If milliSeconds <= 249 OrElse (milliSeconds >= 500 AndAlso milliSeconds <= 749) Then
            _flashingAreOn = True
        Else
            _flashingAreOn = False
        End If

        _newEvents.Clear()
        _patchBayEvents.Clear()
        _changedDevices.Clear()

        Try
            'lock everybody else out because we need to 
            'importantly, clear the queue so we don't have old states
            'in it
            HardwareEventSink.Instance.Lock()
            For Each d In _ActiveDevices
                d.TurnOffPulses()
                d.ReadDevice()
                d.UpdateFlashing(_flashingAreOn)
            Next

            'all inputs should be read
            Dim changes = HardwareEventSink.Instance.Drain()
            If changes.Any Then
                'this loop iterates only through the HARDWARE changes.
                For Each hwState In changes

                    Dim newEvent As New HardwareEvent()

                    'may or may not be an input event. 
                    'even if it's an (HWChange) input, it could be a coincidence.
                    With newEvent
                        .Server = _ServerInfo
                        .ServiceDeviceIndex = hwState.DeviceReference
                        .DeviceLineIndex = hwState.LineNumber
                        .IsOn = hwState.IsOn
                        .WasOn = hwState.WasOn
                        .LineType = hwState.LineType
                        .Timestamp = hwState.TimestampUtc
                        .NewState = hwState.State
                        .PreviousState = hwState.PreviousState
                        .Line = hwState.Line
                        _newEvents.Add(newEvent)
                        ' This is keyed by device index, so a device with many changes is written
                        ' once. First throws if no configured device has this index. Control then
                        ' jumps to the Catch, and all remaining changes and output writes for this
                        ' pass are skipped.
                        _changedDevices(newEvent.ServiceDeviceIndex) = _Config.Devices.Where(Function(dev) dev.DeviceReference = newEvent.ServiceDeviceIndex).First
                    End With
                Next

                'use the _newEvents to be comprehensive of HWChanges as well as logical 
                '2-way source coincidences.
                'if there are any HWchanges, they will have been added to _newEvents collection IN CHRONOLOGICAL ORDER
                'in the DoPatchBay function, logically changed Sources will also go into the _newEvents 
                'collection

                'do patchbay is a sub.  It may modify _newEvents and it adds affectedDevices to _changedDevices

                DoPatchBay(_newEvents, _changedDevices, _patchBayEvents)

                'if there are any patchbayEvents from DoPatchBay, then let's use those and ignore the others.
                If _patchBayEvents.Any Then
                    ' When linking produced any events, they replace the hardware events entirely
                    ' rather than being merged with them.
                    _newEvents.Clear()
                    _newEvents.AddRange(_patchBayEvents)
                End If
            End If
            'now _newEvents has all the events in chronological order that we must send to the client
            For Each aDevice In _changedDevices.Values
                Dim eventsForThisDevice = _newEvents.Where(Function(nev) nev.ServiceDeviceIndex = aDevice.DeviceReference).ToList
                'but the _newEvents includes OutputEvents for all the Devices.
                'so we must filter it down to just the ones that are flagged with ServiceDeviceIndex = a changed Device
                If eventsForThisDevice.Any Then
                    aDevice.WriteOutputs(eventsForThisDevice)
                End If
            Next
        Catch ex As Exception
            AppendException2(ex)
            Console.WriteLine(ex.Message & vbLf & ex.StackTrace)
        End Try

        ' This runs after the Catch, so line changes are reset and the sink is unlocked even when
        ' a pass fails. Without the reset, the same changes would be reported again on the next
        ' pass.
        For Each activeDevice In _ActiveDevices
            activeDevice.ResetLineChanges()
        Next

        If _newEvents.Any AndAlso Environment.UserInteractive Then
            'just for debug: with a console window open, this shows the events in real time.

            For Each [event] In _newEvents
                Append2(DebugMode.ReadWrite, $"New event: Dev {[event].ServiceDeviceIndex} Line {[event].DeviceLineIndex} State {[event].NewState}")
                Console.WriteLine($"Device {[event].ServiceDeviceIndex} line {[event].DeviceLineIndex} state: {[event].NewState}, IsOn:{[event].IsOn}")
            Next
        End If

        ' Release the lock.
        HardwareEventSink.Instance.Unlock()
        'final preparation of all the changes
        'they must go out SORTED ascending BY TIMESTAMP
        _pass += 1
        'this is a list of all the new events that will go to the client
        _newEvents = _newEvents.OrderBy(Function(ev) ev.Timestamp).ToList

        Return _newEvents
    End Function

    ''' <summary>
    ''' A HWChange = a HW event
    ''' A HardwareEvent = a HWChange passed through the patchbay logic testing for 2-way BSP links
    ''' 
    ''' Scenario 1:  
    ''' A changes to "X"
    ''' B also changes to "X"
    ''' there should be no action.   the Soruces remain "X"
    ''' They don't need to pick up a Link state.
    ''' 
    ''' Scenario 2:
    ''' A changes to "X"
    ''' B changes to "Y"
    ''' they will by symmtery revert to "C"
    ''' 
    ''' Scenario3:  #### Alphabet changed. C is gone. D has become C. 
    ''' A changes to "C"  ==> B will change to "D"
    ''' B chagnged to "C" ** reversion
    ''' -- so there are ultimately no changed to A or B.
    ''' User clicks on any scalar.  Later---The circumstances in Scenario 3 repeat.
    ''' 
    ''' Suppose the remaining modes are clear and set. 
    ''' A has 2 events: Set and Clear.
    ''' Let's look at Set.
    ''' </summary>
    ''' <param name="newEvents">The subject list of HardwarrEvents to pass thru the filter; receives the filtered output</param>
    ''' <param name="events">The original events; matching entries are removed from the output</param>
    ''' <param name="patchBay2WayLinks">The 2-way patchbay links</param>
    Public Shared Sub FilterDupsAnd2WayPatchBayEvents(ByRef newEvents As List(Of HardwareEvent), events As List(Of HardwareEvent), patchBay2WayLinks As List(Of PatchBayLink))

        ' An empty list is returned unchanged and nothing is logged as filtered.
        If newEvents.Count = 0 Then
            ExitMethod2(DebugMode.ReadWrite, "No filtering needed")
            ' all is well.  PatchBayLinks will be copied from original submitting function (the caller).
            Return
        End If

        For Each ev In events
            Append2(DebugMode.ReadWrite, $"Passed to filter: Dev {ev.ServiceDeviceIndex} Line {ev.DeviceLineIndex} State {ev.NewState}")
        Next

        ' This dictionary will contain the entries of the original events collection, retaining only the First One of each key.
        Dim dvDups = New Dictionary(Of String, HardwareEvent)(events.Count)
        For Each ev In events
            ' The key joins device, line and state, for example "3-7-Set". Two events on one line
            ' with different states are both kept.
            Dim key As String = $"{ev.ServiceDeviceIndex}-{ev.DeviceLineIndex}-{ev.NewState}"
            If Not dvDups.ContainsKey(key) Then dvDups.Add(key, ev)
        Next

        'descending
        newEvents = newEvents.OrderByDescending(Function(ev) ev.Timestamp).ToList

        Dim dvOriginalAndSurvivingPbEvents As New Dictionary(Of String, HardwareEvent)(events.Count)
        For Each ev In newEvents
            Dim key As String = $"{ev.ServiceDeviceIndex}-{ev.DeviceLineIndex}-{ev.NewState}"
            If Not dvOriginalAndSurvivingPbEvents.ContainsKey(key) Then dvOriginalAndSurvivingPbEvents.Add(key, ev)
        Next

        Dim kvpPbEvents As List(Of KeyValuePair(Of String, HardwareEvent)) = dvOriginalAndSurvivingPbEvents.ToList

        ' Part 1.  Remove all 2-way PatchBay links within the input PatchBay events collection from any link with a trigger with a state wherein the target is set 
        'and the trigger IS set.

        For Each kvp In kvpPbEvents

            Select Case kvp.Value.NewState
                ' Only the first entry whose state is Changing, Clear or Set that finds any
                ' targets does the removal, because of the Exit For below. It removes the entries
                ' on the lines joined to it by a two-way link; events of other lines survive.
                Case HardwareLineStateEnum.Changing, HardwareLineStateEnum.Clear, HardwareLineStateEnum.Set
                    ' following created solely from individual kvp
                    Dim targetKVPs As List(Of KeyValuePair(Of String, HardwareEvent)) = dvOriginalAndSurvivingPbEvents.Where(Function(kvp1) patchBay2WayLinks.Any(Function(link) (link.Device1Reference = kvp.Value.ServiceDeviceIndex AndAlso link.Line1Reference = kvp.Value.DeviceLineIndex AndAlso link.Device2Reference = kvp1.Value.ServiceDeviceIndex AndAlso link.Line2Reference = kvp1.Value.DeviceLineIndex) OrElse
                                                                                                                                 (link.Device2Reference = kvp.Value.ServiceDeviceIndex AndAlso link.Line2Reference = kvp.Value.DeviceLineIndex AndAlso link.Device1Reference = kvp1.Value.ServiceDeviceIndex AndAlso link.Line1Reference = kvp1.Value.DeviceLineIndex))).
                    ToList

                    If targetKVPs.Any Then
                        For Each targetKVP In targetKVPs
                            Dim trgKey As String = targetKVP.Key
                            dvOriginalAndSurvivingPbEvents.Remove(trgKey)
                        Next
                        Exit For
                    End If

            End Select
        Next

        ' Now we remove all PatchBay links that are arising as responses. 
        'Because we didn't store the pbLinks collection, we now have to remove the response triggers by results instead.
        If events.Any Then
            ' The copy is needed because entries are removed from the dictionary inside the loop.
            kvpPbEvents = dvOriginalAndSurvivingPbEvents.ToList
            ' This makes a copy while the code immediately below modifies the target dvOriginalAndSurvivingPbEvents.  VB doesn't allow modifying when iterating.
            For Each kvp In kvpPbEvents
                Dim key As String = $"{kvp.Value.ServiceDeviceIndex}-{kvp.Value.DeviceLineIndex}-{kvp.Value.NewState}"
                ' Any surviving event whose device, line and state match an original event is
                ' dropped. After this, only events produced by linking remain.
                If dvDups.ContainsKey(key) Then dvOriginalAndSurvivingPbEvents.Remove(kvp.Key)
            Next
        End If

        For Each ev In dvOriginalAndSurvivingPbEvents.Values
            Append2(DebugMode.ReadWrite, $"Output of filter: Dev {ev.ServiceDeviceIndex} Line {ev.DeviceLineIndex} State {ev.NewState}")
        Next

        ' The output follows dictionary order, not timestamps, so callers that need chronological
        ' order must sort again.
        newEvents = dvOriginalAndSurvivingPbEvents.Values.ToList

    End Sub


End Class
