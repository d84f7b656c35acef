#Region "Imports"
Imports Automation.BDaq
Imports GaldeLio.Common6
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports PieHidDotNet
Imports Serilog
Imports System.Collections.Generic
Imports System.Net
Imports System.NET.Sockets
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Web.Http
Imports System.Web.Http.Dispatcher
Imports System.Web.Http.ExceptionHandling

#End Region

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

#Region "Variables and properties"

    ''' <summary>
    ''' Data-URI bitmap used as the collapsed-state icon. Every expandable section header starts
    ''' with it, and the page script copies it back from the hidden plusImage element whenever a
    ''' section is collapsed.
    ''' </summary>
    Private Const IMAGE_PLUS_BASE64 As String =
        "data:image/bmp;base64,Qk0yAQAAAAAAADYAAAAoAAAACQAAAAkAAAABABgAAAAAAAAAAADEDgAAxA4AAAAAAAAAAAAAvLu6kZGRkZGRkZGRkZGRkZGRkZGRkZGRvLu6/5GRkePj4+Pj4+Pj4+Pj4+Pj4+Pj4+Pj45GRkf+RkZHj4+Pj4+Pj4+NyQinj4+Pj4+Pj4+ORkZH/kZGR7O3t7O3t7O3tckIp7O3t7O3t7O3tkZGR/5GRkfv7+qdjS6djS6djS6djS6djS/v7+pGRkf+RkZH7+/r7+/r7+/pyQin7+/r7+/r7+/qRkZH/kZGR/Pz8/Pz8/Pz8ckIp/Pz8/Pz8/Pz8kZGR/5GRkfz8/Pz8/Pz8/Pz8/Pz8/Pz8/Pz8/JGRkf+8u7qRkZGRkZGRkZGRkZGRkZGRkZGRkZG8u7r/"

    ''' <summary>
    ''' Icon for the expanded state. It reaches the page only through the hidden minusImage element,
    ''' whose src ToggleElementExpanded copies onto the clicked header image.
    ''' </summary>
    Private Const IMAGE_MINUS_BASE64 As String =
        "data:image/bmp;base64,Qk0yAQAAAAAAADYAAAAoAAAACQAAAAkAAAABABgAAAAAAAAAAADEDgAAxA4AAAAAAAAAAAAAvLu6kZGRkZGRkZGRkZGRkZGRkZGRkZGRvLu6/5GRkePj4+Pj4+Pj4+Pj4+Pj4+Pj4+Pj45GRkf+RkZHj4+Pj4+Pj4+Pj4+Pj4+Pj4+Pj4+ORkZH/kZGR7O3t7O3t7O3t7O3t7O3t7O3t7O3tkZGR/5GRkezt7adjS6djS6djS6djS6djS+zt7ZGRkf+RkZH7+/r7+/r7+/r7+/r7+/r7+/r7+/qRkZH/kZGR+/v6+/v6+/v6+/v6+/v6+/v6+/v6kZGR/5GRkfv7+vv7+vv7+vv7+vv7+vv7+vv7+pGRkf+8u7qRkZGRkZGRkZGRkZGRkZGRkZGRkZG8u7r/"

    ''' <summary>
    ''' UTC start time reported by both admin queries. AdminQueryState converts it to the server's
    ''' local time for display, while AdminQueryStateObject returns the stored value unconverted.
    ''' </summary>
    Private _StartTimeUtc As DateTime

#End Region

#Region "Client heartbeat"
    Public Function RegisterHeartbeatLine(ClientHandle As UInteger, DeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.RegisterHeartbeatLine
        Debug.EnterMethod()
        Dim ret As HardwareReturnCodeEnum
        Try
            Dim clientRegistered As Boolean = False
            Dim clientInfo As ClientConnectionInfo = Nothing
            ' Finding the client also refreshes its LastCommunicationTime, so the call counts as
            ' client activity even when a later check fails.
            For Each c In _Clients
                If c.ClientHandle = ClientHandle Then
                    clientRegistered = True
                    c.LastCommunicationTime = DateTime.UtcNow
                    clientInfo = c
                    Exit For
                End If
            Next

            If Not clientRegistered Then
                Dim s As String = "Client handle " & ClientHandle & " is not registered"
                Debug.ExitMethod(s)
                Return HardwareReturnCodeEnum.NotRegistered
            End If

            ' Devices are matched on DeviceReference, not on their position in the configuration
            ' list; if several share a reference, FirstOrDefault takes the first.
            Dim vDevice = (From d In _Config.Devices Where (d.DeviceReference = DeviceIndex)).FirstOrDefault

            If vDevice Is Nothing Then
                Dim s As String = "Device " & DeviceIndex & " is not available"
                Debug.ExitMethod(s)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            If vDevice.Availability <> DeviceBase.AvailabilityEnum.Enabled Then
                Dim s As String = HardwareReturnCodeEnum.DeviceNotAvailable.ToString
                Debug.ExitMethod(s)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            Dim vLine = (From l In vDevice.Lines Where (l.LineIndex = LineIndex)).FirstOrDefault

            If vLine Is Nothing Then
                Dim s As String = "Line " & LineIndex & " is not available"
                Debug.ExitMethod(s)
                Return HardwareReturnCodeEnum.LineNotAvailable
            End If

            If vLine.LineType <> HardwareLineTypeEnum.Output Then
                Dim s As String = "Line " & LineIndex & " is not an output line"
                Debug.ExitMethod(s)
                Return HardwareReturnCodeEnum.NotAnOutputLine
            End If

            ' A subscription is created only when none exists. If the client already has a
            ' heartbeat line, the stored device and line indices stay unchanged, yet the newly
            ' requested line is still set to Flash below.
            If clientInfo.HeartbeatLine Is Nothing Then
                clientInfo.HeartbeatLine = New ClientLineSubscription()
                With clientInfo.HeartbeatLine
                    .ServerDeviceIndex = DeviceIndex
                    .DeviceLineIndex = LineIndex
                End With
            End If

            ' The state is written directly on the line object here, whereas clearing in
            ' UnsetHeartbeatLine goes through the device's ChangeLineState.
            vLine.State = HardwareLineStateEnum.Flash

            If vLine IsNot Nothing Then
                Me.AddClientLogEntry(clientInfo, String.Format("Registered Heartbeat Line {0} on device {1}", vLine.Description, vDevice.Description), HardwareServerLogEntry.StatusEnum.OK)
            End If

            ret = HardwareReturnCodeEnum.OK

        Catch ex As Exception
            ret = HardwareReturnCodeEnum.CommunicationError
            Dim s As String = "Error registering heartbeat line: " & ex.Message
            Debug.Append(s)
        End Try
        Debug.ExitMethod()
        Return ret
    End Function

    ''' <summary>
    ''' Removes a client's heartbeat binding and clears the line. Unlike registration, the device is
    ''' checked before the client, so an unknown or disabled device returns DeviceNotAvailable even
    ''' for an unregistered handle. HeartbeatLineNotRegistered comes back only when the client is
    ''' bound to a different device or line; a client with no binding at all falls through and still
    ''' has the requested line cleared.
    ''' </summary>
    Public Function UnregisterHeartbeatLine(ClientHandle As UInteger, DeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.UnregisterHeartbeatLine
        Debug.EnterMethod("Client handle " & ClientHandle)

        Dim clientRegistered As Boolean = False
        Dim ret As HardwareReturnCodeEnum

        Try
            Dim vDevice = (From d In _Config.Devices Where (d.DeviceReference = DeviceIndex)).FirstOrDefault
            If vDevice Is Nothing Then
                Dim s As String = "Device " & DeviceIndex & " is not available"
                Debug.ExitMethod(s)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            If vDevice.Availability <> DeviceBase.AvailabilityEnum.Enabled Then
                Dim s As String = HardwareReturnCodeEnum.DeviceNotAvailable.ToString
                Debug.ExitMethod(s)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            Dim clientInfo As ClientConnectionInfo = Nothing
            For Each c In _Clients
                If c.ClientHandle = ClientHandle Then
                    clientRegistered = True
                    c.LastCommunicationTime = DateTime.UtcNow
                    clientInfo = c
                    Exit For
                End If
            Next

            If Not clientRegistered Then
                Debug.ExitMethod("Client handle not registered")
                Return HardwareReturnCodeEnum.NotRegistered
            End If

            If clientInfo.HeartbeatLine IsNot Nothing Then
                If clientInfo.HeartbeatLine.ServerDeviceIndex = DeviceIndex AndAlso clientInfo.HeartbeatLine.DeviceLineIndex = LineIndex Then
                    clientInfo.HeartbeatLine = Nothing
                Else
                    Debug.ExitMethod("Heartbeat line not registered")
                    Return HardwareReturnCodeEnum.HeartbeatLineNotRegistered
                End If
            End If

            ' The line is cleared only after the binding has been dropped, and
            ' UnsetHeartbeatLine's result becomes this method's return code.
            ret = UnsetHeartbeatLine(ClientHandle, DeviceIndex, LineIndex)

            ' The log entry is written only when clearing reported OK and the line exists on the
            ' device, so a failed clear leaves no client log trace.
            If ret = HardwareReturnCodeEnum.OK Then
                Dim vLine = (From l In vDevice.Lines Where (l.LineIndex = LineIndex)).FirstOrDefault
                If vLine IsNot Nothing Then
                    AddClientLogEntry(clientInfo, String.Format("Unregistered Heartbeat Line {0} on device {1}", vLine.Description, vDevice.Description), HardwareServerLogEntry.StatusEnum.OK)
                End If
            End If

        Catch ex As Exception
            ret = HardwareReturnCodeEnum.CommunicationError
            Dim s As String = "Error unregistering heartbeat line: " & ex.Message
            Debug.Append(s)
        End Try
        Debug.ExitMethod()
        Return ret

    End Function

    ''' <summary>
    ''' Clears a line by asking its device to change state, tagging the change as coming from a
    ''' client connection. It returns OK whenever no exception is thrown, including when the client,
    ''' device or line lookup finds nothing. Callers therefore cannot tell a missing line from a
    ''' successful clear.
    ''' </summary>
    Private Function UnsetHeartbeatLine(ClientHandle As UInteger, ServiceDeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum
        Debug.EnterMethod()
        Try
            ' The client lookup here does not refresh LastCommunicationTime; it only gates whether
            ' the line is touched.
            Dim ci = (From c In _Clients Where (c.ClientHandle = ClientHandle)).FirstOrDefault
            If ci IsNot Nothing Then
                Dim vDevice As DeviceBase = (From d In _Config.Devices Where (d.DeviceReference = ServiceDeviceIndex)).FirstOrDefault
                If vDevice IsNot Nothing Then
                    Dim vLine As Line = (From l In vDevice.Lines Where (l.LineIndex = LineIndex)).FirstOrDefault
                    If vLine IsNot Nothing Then
                        vDevice.ChangeLineState(vLine, False, HardwareLineStateEnum.Clear, HWStateChange.LineStateChangeSourceEnum.ClientConnection, Nothing, Nothing, True)
                    End If
                End If
            End If
            Return HardwareReturnCodeEnum.OK
        Catch ex As Exception
            Dim s As String = "Error unsetting heartbeat line: " & ex.Message
            Debug.Append(s)
            Return HardwareReturnCodeEnum.CommunicationError
        Finally
            Debug.ExitMethod()
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Internal lookup with no client check. A missing device or line yields Invalid, while an
    ''' exception falls through to Clear. Invalid therefore means "not found", and Clear can mean
    ''' either a clear line or a failure.
    ''' </summary>
    Friend Function InternalGetLineState(deviceReference As Integer, lineNumber As Integer) As HardwareLineStateEnum
        Try
            Dim vDevice As DeviceBase = (From d In _Config.Devices Where (d.DeviceReference = deviceReference)).FirstOrDefault
            If vDevice Is Nothing Then
                Dim s1 As String = "Device " & deviceReference & " is not available"
                Debug.ExitMethod(s1)
                Return HardwareLineStateEnum.Invalid
            End If

            Dim vLine As Line = (From l In vDevice.Lines Where (l.LineIndex = lineNumber)).FirstOrDefault
            If vLine Is Nothing Then
                Dim s1 As String = "Line " & lineNumber & " is not available"
                Debug.ExitMethod(s1)
                Return HardwareLineStateEnum.Invalid
            End If
            Return vLine.State
        Catch ex As Exception
            Debug.Append("Error getting line state: " & ex.Message)
        End Try
        Return HardwareLineStateEnum.Clear
    End Function

#Region "Client line state"
    ''' <summary>
    ''' Returns a line's state for a registered client or for the HTTP stub handle. Every failure
    ''' (unknown client, device or line, or an exception) returns Clear, which looks the same as a
    ''' line that really is clear; InternalGetLineState keeps "not found" distinct as Invalid.
    ''' </summary>
    Public Function GetLineState(ClientHandle As UInteger, ServiceDeviceIndex As Integer, LineIndex As Integer) As HardwareLineStateEnum Implements IHardwareServer.GetLineState
        Debug.EnterMethod()

        Dim l As HardwareLineStateEnum
        Try
            Dim b As Boolean = (ClientHandle = HardwareShared.HTTPClientHandleStub) 'the HTTP API (admin web UI) handle, as in SetHardwareLine
            ' Unlike the heartbeat methods, this lookup does not update the client's
            ' LastCommunicationTime, so polling line state does not count as activity.
            For Each c In _Clients
                If c.ClientHandle = ClientHandle Then
                    b = True
                    Exit For
                End If
            Next
            If Not b Then
                Dim s As String = "Client not registered"
                Debug.ExitMethod(s)
                Return HardwareLineStateEnum.Clear
            End If

            Dim events As New List(Of HardwareEvent)

            ' The device's Availability is not checked here, so a disabled device still reports
            ' the stored state of its lines.
            Dim vDevice As DeviceBase = (From d In _Config.Devices Where (d.DeviceReference = ServiceDeviceIndex)).FirstOrDefault
            If vDevice Is Nothing Then
                Dim s As String = "Device " & ServiceDeviceIndex & " is not available"
                Debug.ExitMethod(s)
                Return HardwareLineStateEnum.Clear
            End If

            Dim vLine As Line = (From n In vDevice.Lines Where (n.LineIndex = LineIndex)).FirstOrDefault
            If vLine Is Nothing Then
                Dim s As String = "Line " & LineIndex & " is not available"
                Debug.ExitMethod(s)
                Return HardwareLineStateEnum.Clear
            End If
            l = vLine.State

        Catch ex As Exception
            l = HardwareLineStateEnum.Clear
            Dim s As String = "Error getting line state: " & ex.Message
            Debug.Append(s)
        End Try
        Debug.ExitMethod()
        Return l
    End Function

    ''' <summary>
    ''' Same lookup as GetLineState, but it returns the line's IsOn flag and gives False on every
    ''' failure. The HTTP stub handle is not accepted here, so only handles found in _Clients get a
    ''' real answer.
    ''' </summary>
    Public Function GetLineIsOn(ClientHandle As UInteger, ServiceDeviceIndex As Integer, LineIndex As Integer) As Boolean Implements IHardwareServer.GetLineIsOn
        Debug.EnterMethod()

        Dim isOn As Boolean
        Try
            Dim b As Boolean = False
            For Each c In _Clients
                If c.ClientHandle = ClientHandle Then
                    b = True
                    Exit For
                End If
            Next

            If Not b Then
                Dim s As String = "Client not registered"
                Debug.ExitMethod(s)
                Return False
            End If

            Dim events As New List(Of HardwareEvent)

            Dim vDevice As DeviceBase = (From d In _Config.Devices Where (d.DeviceReference = ServiceDeviceIndex)).FirstOrDefault
            If vDevice Is Nothing Then
                Dim s As String = "Device " & ServiceDeviceIndex & " is not available"
                Debug.ExitMethod(s)
                Return False
            End If

            Dim vLine As Line = (From n In vDevice.Lines Where (n.LineIndex = LineIndex)).FirstOrDefault
            If vLine Is Nothing Then
                Dim s As String = "Line " & LineIndex & " is not available"
                Debug.ExitMethod(s)
                Return False
            End If
            isOn = vLine.IsOn

        Catch ex As Exception
            isOn = False
            Dim s As String = "Error getting line state: " & ex.Message
            Debug.Append(s)
        End Try
        Debug.ExitMethod()
        Return isOn

    End Function

#End Region

#Region "Admin client"

    ''' <summary>
    ''' Returns a snapshot object of the server state when the password matches. The comparison uses
    ''' =, which is case-sensitive, unlike AdminQueryState. A wrong password returns an empty
    ''' HardwareServerState rather than an error or Nothing.
    ''' </summary>
    Public Function AdminQueryStateObject(Password As String) As HardwareServerState Implements IHardwareServer.AdminQueryStateObject

        Debug.EnterMethod()

        Dim s As New HardwareServerState

        If Password = HardwareShared.AdminPassword Then
            ' Locking on Me serialises the snapshot with any other code that locks on this
            ' instance. ToList builds new lists, but the ClientConnectionInfo elements in them are
            ' the same objects the server keeps using.
            SyncLock Me
                Try
                    s.StartTime = _StartTimeUtc
                    s.ServerVersion = My.Application.Info.Version
                    s.Clients = _Clients.ToList
                    ' _SrClients is appended to the new list, so _Clients itself is not modified.
                    s.Clients.AddRange(_SrClients)
                    s.ServerEvents = LogEvents.ToList
                Catch ex As Exception
                    ' On failure the partly filled state object is still returned, for example
                    ' with StartTime set but ServerEvents empty.
                    Debug.ReportError("enumerating clients", ex)
                End Try
            End SyncLock
        End If
        Debug.ExitMethod()


        Return s

    End Function

    ''' <summary>
    ''' Builds a self-contained HTML status page. The password is compared ignoring case, and a
    ''' mismatch returns an empty string before any tracing starts. The body is built as a plain
    ''' string first and then spliced into an XML literal that carries the toggle script. Any
    ''' exception while building returns an empty string.
    ''' </summary>
    Public Function AdminQueryState(Password As String) As String Implements IHardwareServer.AdminQueryState
        If String.Compare(Password, HardwareShared.AdminPassword, True) <> 0 Then Return String.Empty

        Debug.EnterMethod()

        Dim s As String = ""
        Try
            s = "<div style='padding:10px'><div style='width:100%;box-sizing: border-box;'>"
            ' Numbers the collapsible client divs so that each header's onclick targets a unique
            ' id: the first client gets clientDiv1, the second clientDiv2, and so on.
            Dim pcount As Integer = 1

            s &= "<table cellpadding='0' cellspacing='0' style='width:100%;height:28px;margin:5px'>"
            s &= "<tr><td align='center' style='background-color: lightgray;text-align:center;background-color:#dddddd'>Service Information</td></tr>"
            s &= "</table>"

            ' ToLocalTime converts the stored UTC value using the time zone of the machine running
            ' the service, not the viewer's.
            s &= "<table><tr><td>Service Start Time:</td><td>" & _StartTimeUtc.ToLocalTime() & "</td></tr></table>"

            s &= "<table cellpadding='0' cellspacing='0' style='width:100%;background-color: lightgray;height:28px;margin:5px;border:0px'>"
            s &= "<tr style='background-color: #eeeeee'>"
            ' The icon passes its own img element and the target div id to the page script. The
            ' div starts with display:none, so every section opens collapsed to match the plus
            ' icon.
            s &= $"<td style='width:24px;text-align:center'><img src='{IMAGE_PLUS_BASE64}' onclick=""javascript:ToggleElementExpanded(this, 'serverDiv');""></img></td>"
            s &= "<td>Service Event Log</td></tr></table>"

            ' The server has a log of events
            s &= "<div id='serverDiv' style='width:80%;display:none;margin:20px'>"
            s &= "<table cellpadding='0' cellspacing='0' style='width:100%;'>"
            s &= "<th align='left' style='height:20px'>Timestamp</th>"
            s &= "<th align='left' style='height:20px'>Client Ref</th>"
            s &= "<th align='left' style='height:20px'>Client Address</th>"
            s &= "<th align='left' style='height:20px'>Event</th>"

            ' Events are listed newest first. The same ordering is used for each client's own log
            ' below.
            For Each evt In LogEvents.OrderByDescending(Function(v) v.Timestamp)
                s &= "<tr style='height:18px'>"
                s &= "<td>" & evt.Timestamp.ToString & "</td>"
                ' Events without a client are attributed to the configuration editor on the
                ' loopback address.
                If evt.Client Is Nothing Then
                    s &= "<td>Configuration Editor</td>"
                    s &= "<td>127.0.0.1</td>"
                Else
                    ' Client-supplied text is HTML-encoded; timestamps and addresses are generated
                    ' by the code and inserted as they are.
                    s &= "<td>" & WebUtility.HtmlEncode(evt.Client.TheirConnectionReference) & "</td>"
                    Dim a = evt.Client.IPEndpoint.Address.MapToIPv4
                    Dim l As String
                    If IPAddress.IsLoopback(a) Then
                        l = "localhost"
                    Else
                        l = a.ToString
                    End If
                    s &= "<td>" & l & "</td>"
                End If
                s &= "<td>" & WebUtility.HtmlEncode(evt.EventText) & "</td>"
                s &= "</tr>"
            Next
            s &= "</table>"
            s &= "</div>" ' End of serverDiv

            ' And the connected clients. Each client has a log of events
            s &= "<p></p>"
            s &= "<table><tr><td>Client connections:</td></tr></table>"
            ' These hidden images are where the script fetches the icons it swaps in by id, so
            ' these ids must stay unique on the page.
            s &= $"<img id='plusImage' style='display:none;' src='{IMAGE_PLUS_BASE64}'></img>"
            s &= $"<img id='minusImage' style='display:none;' src='{IMAGE_MINUS_BASE64}'></img>"

            ' Only _Clients are rendered here; the _SrClients that AdminQueryStateObject includes
            ' do not appear on this page.
            For Each cci In _Clients
                s &= "<table cellpadding='0' cellspacing='0' style='width:100%;background-color: lightgray;height:28px;margin:5px;border:0px'>"
                s &= "<tr style='background-color: #eeeeee'>"
                s &= $"<td style='width:24px;text-align:center'><img src='{IMAGE_PLUS_BASE64}' onclick=""javascript:ToggleElementExpanded(this, 'clientDiv" & pcount & "');""></img></td>"
                s &= "<td>" & WebUtility.HtmlEncode(cci.TheirConnectionReference) & "</td></tr></table>"
                s &= "<div id='clientDiv" & pcount & "' style='width:80%;display:none;margin:20px'>"
                s &= "<table cellpadding='0' cellspacing='0' style='width:100%;'>"
                s &= "<th align='left' style='height:20px'>Timestamp</th>"
                s &= "<th align='left' style='height:20px'>Event</th>"
                For Each evt In cci.LogEvents.OrderByDescending(Function(v) v.Timestamp)
                    s &= "<tr style='height:18px'>"
                    s &= "<td>" & evt.Timestamp.ToString & "</td>"
                    s &= "<td>" & WebUtility.HtmlEncode(evt.EventText) & "</td>"
                    s &= "</tr>"
                Next
                ' A client with an empty log gets a placeholder row, so its expanded section is
                ' not blank.
                If cci.LogEvents.Count = 0 Then
                    s &= "<tr style='height:18px'>"
                    s &= "<td>There are no events for this client.</td>"
                    s &= "</tr>"
                End If
                s &= "</table>"
                s &= "</div>" ' End of clientDiv

                pcount += 1
            Next

            ' Only enabled VirtualNetwork devices are listed. The cast below relies on the Type
            ' filter to guarantee a VirtualNetworkDevice.
            For Each d In (From d1 In _Config.Devices Where (d1 IsNot Nothing AndAlso d1.Type = DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork AndAlso d1.Availability = DeviceBase.AvailabilityEnum.Enabled))
                s &= "<p></p>"
                Dim vs = CType(d, VirtualNetworkDevice)
                Dim x = vs.ConnectedClients
                ' A device with no connected clients contributes only the empty paragraph and no
                ' heading.
                If x Is Nothing OrElse x.Count = 0 Then
                    Continue For
                End If
                s &= $"<table><tr><td>{vs.Description} connections:</td></tr></table>"

                For Each cs In x
                    s &= "<table cellpadding='0' cellspacing='0' style='width:100%;background-color: lightgray;height:28px;margin:5px;border:0px'>"
                    s &= "<tr style='background-color: #eeeeee'>"
                    Dim con As String
                    ' The socket's remote endpoint is cast to IPEndPoint and shown with the same
                    ' IPv4 mapping and localhost substitution as logged clients.
                    Dim a = CType(cs.RemoteEndPoint, IPEndPoint).Address.MapToIPv4
                    If IPAddress.IsLoopback(a) Then
                        con = "localhost"
                    Else
                        con = a.ToString
                    End If
                    s &= "<td>" & con & "</td></tr></table>"
                    ' These sections contain column headers only; no event rows are written for
                    ' network connections.
                    s &= "<div id='clientDiv" & pcount & "' style='width:80%;display:none;margin:20px'>"
                    s &= "<table cellpadding='0' cellspacing='0' style='width:100%;'>"
                    s &= "<th align='left' style='height:20px'>Timestamp</th>"
                    s &= "<th align='left' style='height:20px'>Event</th>"
                    s &= "<th align='left' style='height:20px'>Device</th>"
                    s &= "<th align='left' style='height:20px'>Line</th>"
                    s &= "<th align='left' style='height:20px'>Line State</th>"
                    s &= "</table>"
                    s &= "</div>" ' End of clientDiv
                    s &= "</table>"
                Next
            Next

            s &= "</div></div>"

            ' The script sits as text inside an XElement, and ToString would escape any <, > or &
            ' in it, so the script has to stay free of those characters.
            Dim q As XElement =
                    <html>
                        <body style="margin:0px;padding:0px;font-family:Tahoma;font-size:9pt;">BRSVCBODY</body>
                        <script type="text/javascript">
                       function ToggleElementExpanded(imgElement, divElementId)
                       {
                       var el = document.getElementById(divElementId);
                       if (el.style.display == "none")
                       {
                       el.style.display = "inline";
                       imgElement.src = document.getElementById("minusImage").src;
                       }
                       else
                       {
                       el.style.display = "none";
                       imgElement.src = document.getElementById("plusImage").src;
                       }
                       }
                       </script>
                    </html>


            ' The placeholder is replaced only after ToString, so the body string is never parsed
            ' or escaped as XML. The text BRSVCBODY must not occur anywhere else in the page. The
            ' DOCTYPE is prepended because the element itself carries no document type.
            s = "<!DOCTYPE html>" & q.ToString.Replace("BRSVCBODY", s)

        Catch ex As Exception
            ' An empty string is the single failure signal, the same one a wrong password
            ' produces.
            s = ""
            Debug.Append("Exception in AdminQueryState: " & ex.Message)
        End Try

        Debug.ExitMethod()
        Return s
    End Function

#End Region

End Class
