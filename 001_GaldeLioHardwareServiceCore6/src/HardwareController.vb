Imports System.Web.Http
Imports GaldeLio.Common6

''' <summary>
''' Web API controller whose actions read, set and pulse hardware lines through the shared
''' HardwareServer instance, wrapping each server result in an EnumResult.
''' </summary>
Public Class HardwareController
    Inherits ApiController
    ''' <summary>
    ''' Watcher tied to this controller instance; each action records its own name as an event
    ''' through it.
    ''' </summary>
    Private ReadOnly MetricsWatcher As New Common6.Metrics.ObjectWatcher(Me)

    <HttpGet>
    Public Async Function ReadLine(ByVal deviceReference As Integer, lineNumber As Integer) As Task(Of EnumResult(Of HardwareLineStateEnum))
        ' Awaiting an already completed task gives the Async function an Await; everything after
        ' it runs synchronously.
        Await Task.CompletedTask
        Me.MetricsWatcher.TrackEvent("ReadLine")
        EnterMethod2(DebugMode.Error, $"deviceReference: {deviceReference}, lineNumber: {lineNumber}")
        ' Reads pass the shared HTTP stub client handle, not a handle per caller.
        Dim Result = HardwareServer.Instance.GetLineState(HardwareShared.HTTPClientHandleStub, deviceReference, lineNumber)
        ExitMethod2(DebugMode.Error, $"result: {Result}")
        Return New EnumResult(Of HardwareLineStateEnum)(Result)
    End Function

    <HttpGet, HttpPost>
    Public Async Function WriteLine(ByVal deviceReference As Integer, lineNumber As Integer, lineState As HardwareLineStateEnum) As Task(Of EnumResult(Of HardwareReturnCodeEnum))
        Await Task.CompletedTask
        EnterMethod2(DebugMode.Error, $"deviceReference: {deviceReference}, lineNumber: {lineNumber}, lineState:{lineState.ToString()}")

        Me.MetricsWatcher.TrackEvent("WriteLine")

        ' Every write passes the same fixed one-second TimeSpan, whatever lineState is.
        Dim Result = HardwareServer.Instance.SetHardwareLine(HardwareShared.HTTPClientHandleStub, deviceReference, lineNumber, lineState, TimeSpan.FromSeconds(1))
        ExitMethod2(DebugMode.Error, $"result: {Result}")
        Return New EnumResult(Of HardwareReturnCodeEnum)(Result)
    End Function


    <HttpGet, HttpPost>
    Public Async Function PulseLine(ByVal deviceReference As Integer, lineNumber As Integer, pulseDurationSeconds As Single) As Task(Of EnumResult(Of HardwareReturnCodeEnum))
        Await Task.CompletedTask
        EnterMethod2(DebugMode.Error, $"deviceReference: {deviceReference}, lineNumber: {lineNumber}, pulseDuration:{ToInvariantString(pulseDurationSeconds)}")

        Me.MetricsWatcher.TrackEvent("PulseLine")

        ' Unlike WriteLine, this skips SetHardwareLine and its client handle. It calls
        ' InternalSetHardwareLine with the Pulse state, the caller's duration (0.5 gives 500 ms)
        ' and the HTTP client connection as the change source.
        Dim Result = HardwareServer.Instance.InternalSetHardwareLine(deviceReference, lineNumber, HardwareLineStateEnum.Pulse, TimeSpan.FromSeconds(pulseDurationSeconds), HWStateChange.LineStateChangeSourceEnum.ClientHttpConnection, Nothing, Nothing)
        ExitMethod2(DebugMode.Error, $"result: {Result}")
        Return New EnumResult(Of HardwareReturnCodeEnum)(Result)
    End Function

End Class
