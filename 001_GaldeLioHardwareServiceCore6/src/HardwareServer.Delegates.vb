' Declares the delegate signatures for the HardwareServer partial class, which also implements
' IHardwareServer and IDisposable. The seven client-related delegates all take
' HardwareRequestEventArgs, while the two lifecycle ones take plain EventArgs.
Imports System.Net.Http
Imports System.ServiceModel
Imports System.Security.Permissions
Imports System.Security.Policy
Imports System.Web.Http
Imports Newtonsoft.Json
Imports System.Net.WebSockets
Imports Swashbuckle.Application

Partial Public NotInheritable Class HardwareServer

    Implements IHardwareServer, IDisposable

    ''' <summary>
    ''' All client delegates share the (Object, HardwareRequestEventArgs) signature, so one handler
    ''' method can be attached to any of them.
    ''' </summary>
    Public Delegate Sub ClientCommunicationErrorEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientQueryHardwareEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientRegisteredEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientSubscribeEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientTimedOutEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientUnregisteredEventHandler(sender As Object, e As HardwareRequestEventArgs)
    Public Delegate Sub ClientUnsubscribeEventHandler(sender As Object, e As HardwareRequestEventArgs)
    ''' <summary>
    ''' Closed and Faulted carry no request details, only EventArgs.
    ''' </summary>
    Public Delegate Sub ClosedEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub FaultedEventHandler(sender As Object, e As EventArgs)
End Class
