Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Threading

''' <summary>
''' A device driven by text commands over TCP (listening and/or connecting out), UDP (listening
''' and/or sending) or a COM port. Received text, split by the terminator, sets or clears the input
''' line whose on or off text it equals; a change of an output line sends that line's on or off
''' text, followed by the terminator, to every peer. The terminator, the on-connect command and the
''' lines' own commands are kept URL-encoded (%0D for a carriage return), as the configuration tools
''' edit them.
''' </summary>
<DataContract()>
<DebuggerDisplay("{Description}")>
Public Class VirtualNetworkDevice
    Inherits DeviceBase

    ''' <summary>
    ''' Single: one OnExpression and one OffExpression for every line, {0} standing for the line
    ''' number. Advanced: each line's own LineCommand, in force only within its times.
    ''' </summary>
    Public Enum StringMatchEnum
        [Single]
        ''' <summary>
        ''' In this mode a line with no LineCommand, or whose TimeType is neither Always nor
        ''' Specific, matches nothing and sends nothing, because GetLineTexts returns False for it.
        ''' </summary>
        Advanced
    End Enum

    ''' <summary>
    ''' Open reads the listen, connect and COM settings, so a change to them takes effect only when
    ''' the device is closed and opened again.
    ''' </summary>
    <DataMember> Public Property TcpListenEnabled As Boolean
    <DataMember> Public Property TcpListenPort As Integer
    <DataMember> Public Property TcpConnectEnabled As Boolean
    ''' <summary>
    ''' ConnectThread reads this on every connect attempt, so a changed address is used on the next
    ''' reconnect.
    ''' </summary>
    <DataMember> Public Property TcpConnectAddress As String = ""
    <DataMember> Public Property TcpConnectPort As Integer
    ''' <summary>
    ''' ConnectThread checks this after each connection ends or fails. When it is False, the thread
    ''' stops after the first attempt.
    ''' </summary>
    <DataMember> Public Property TcpConnectKeepConnected As Boolean
    <DataMember> Public Property UdpListenEnabled As Boolean
    <DataMember> Public Property UdpListenPort As Integer
    <DataMember> Public Property UdpSendEnabled As Boolean
    ''' <summary>
    ''' Send reads the UDP address and port on every message, so a change to either applies to the
    ''' next output without reopening.
    ''' </summary>
    <DataMember> Public Property UdpSendAddress As String = ""
    <DataMember> Public Property UdpSendPort As Integer
    <DataMember> Public Property UseComPort As Boolean
    <DataMember> Public Property ComPort As String = ""
    ''' <summary>Baud rate, data bits, parity (0 = none) and stop bits, as the configuration tools default it.</summary>
    <DataMember> Public Property ComPortSettings As String = "9600,8,0,1"
    ''' <summary>
    ''' Kept URL-encoded and decoded on every use: the default is the encoded form of
    ''' HardwareShared.PacketTerminator, so a carriage return is stored as "%0D" and decoded back to
    ''' the single character.
    ''' </summary>
    Private _Terminator As String = WebUtility.UrlEncode(HardwareShared.PacketTerminator)
    <DataMember> Public Property Terminator As String
        Get
            Return _Terminator
        End Get
        Set(value As String)
            ' Only Terminator and OnConnectCommand raise NotifyPropertyChanged when set.
            _Terminator = value
            NotifyPropertyChanged("Terminator")
        End Set
    End Property
    ''' <summary>
    ''' Applies only to TCP connections, both accepted and made out. UDP peers and the COM port
    ''' never receive the on-connect command.
    ''' </summary>
    <DataMember> Public Property SendCommandOnConnect As Boolean
    Private _OnConnectCommand As String = ""
    <DataMember> Public Property OnConnectCommand As String
        Get
            Return _OnConnectCommand
        End Get
        Set(value As String)
            _OnConnectCommand = value
            NotifyPropertyChanged("OnConnectCommand")
        End Set
    End Property
    ''' <summary>
    ''' GetLineTexts reads the mode on every match and send, so switching modes takes effect at
    ''' once.
    ''' </summary>
    <DataMember> Public Property StringMatchMode As StringMatchEnum = StringMatchEnum.Single
    ''' <summary>
    ''' Used as a String.Format pattern with the line index as argument {0}. Unlike line commands,
    ''' the expressions are not URL-decoded, and they are written to XML as CDATA.
    ''' </summary>
    <DataMember> Public Property OnExpression As String = "ON {0}"
    <DataMember> Public Property OffExpression As String = "OFF {0}"

    ''' <summary>
    ''' Close clears this first, so receiving threads whose blocking calls fail when their socket or
    ''' port closes end their loops without logging an error.
    ''' </summary>
    Private _IsRunning As Boolean
    ''' <summary>
    ''' Each of these is made in Open only when its option is on, so any of them may be Nothing;
    ''' Close and Send reach them through ?.
    ''' </summary>
    Private _Listener As TcpListener
    ''' <summary>
    ''' ConnectThread replaces this on every attempt, so Close closes only the current outgoing
    ''' connection.
    ''' </summary>
    Private _ConnectClient As TcpClient
    Private _UdpListener As UdpClient
    Private _UdpSender As UdpClient
    Private _SerialPort As SerialPort
    ''' <summary>Made in Open: a deserialised device runs no field initializers.</summary>
    Private _Clients As List(Of Socket)

    Public Sub New()
        Description = "Virtual Network Device"
        ' Sixteen of each kind, numbered in the loop below.
        InputLineCount = 16
        OutputLineCount = 16
        ' Inputs are lines 1 to 16 and outputs 17 to 32, so every LineIndex is unique.
        For i = 1 To InputLineCount + OutputLineCount
            Dim isInput = i <= InputLineCount
            Lines.Add(New Line With {
                .LineIndex = i,
                .LineType = If(isInput, HardwareLineTypeEnum.Input, HardwareLineTypeEnum.Output),
                .Available = True,
                .Color = If(isInput, Color.MediumSeaGreen, Color.CornflowerBlue).ToArgb,
                .Description = If(isInput, "Input Line ", "Output Line ") & i})
        Next
    End Sub

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.VirtualNetwork
        End Get
    End Property

    ''' <summary>The open TCP connections, both accepted and made out.</summary>
    Public ReadOnly Property ConnectedClients As List(Of Socket)
        Get
            ' Before the first Open the list doesn't exist yet, so callers get an empty list.
            If _Clients Is Nothing Then Return New List(Of Socket)
            SyncLock _Clients
                ' Returns a copy taken under the lock, so Close and Send can walk it while
                ' ServeClient threads add and remove sockets.
                Return _Clients.ToList
            End SyncLock
        End Get
    End Property

    ''' <summary>Every line's command (kept on the line), numbered by the line's index.</summary>
    Public ReadOnly Property LineCommands As List(Of VNDLineCommand)
        Get
            ' The getter modifies the lines: it gives each line a command if it has none and
            ' renumbers each command to its line's index. The result therefore has one entry per
            ' line, 32 by default.
            For Each li In Lines
                If li.LineCommand Is Nothing Then li.LineCommand = New VNDLineCommand
                li.LineCommand.LineNumber = li.LineIndex
            Next
            ' The returned commands are the lines' own objects, so editing them changes the
            ' device.
            Return Lines.Select(Function(li) li.LineCommand).ToList
        End Get
    End Property

    Public Overrides Function Open(logDir As String) As Boolean
        MyBase.Open(logDir)
        InitLog(Path.Combine(logDir, ___BRGeneral.SanitiseFilename(Description, "") & ".log"))
        CanFlash = True
        CanPulse = True
        ' Made before any thread starts, because ServeClient locks and adds to it as soon as a
        ' connection arrives.
        _Clients = New List(Of Socket)
        ' Set before the threads start, because each receive loop tests it on entry.
        _IsRunning = True
        Try
            If TcpListenEnabled Then
                ' Listens on every local interface.
                _Listener = New TcpListener(IPAddress.Any, TcpListenPort)
                ' Lets a reopen after a configuration change bind again while old connections wait.
                _Listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                _Listener.Start()
                StartThread(AddressOf ListenThread)
            End If
            If UdpListenEnabled Then
                ' Binds the UDP port on every local interface.
                _UdpListener = New UdpClient(UdpListenPort)
                StartThread(AddressOf UdpListenThread)
            End If
            ' The sender is left unbound; Send names the target address on each call.
            If UdpSendEnabled Then _UdpSender = New UdpClient()
            If UseComPort Then
                ' The fields are baud, data bits, parity, stop bits, so "9600,8,0,1" gives 9600
                ' baud, 8 data bits, Parity.None and StopBits.One. SerialPort takes parity before
                ' data bits, which is why s(2) comes before s(1). Too few fields or a non-number
                ' throws, and the Catch below then fails the open.
                Dim s = ComPortSettings.Split(","c)
                ' The 500 ms read timeout makes Read return every half second, so ComReadThread
                ' can recheck _IsRunning.
                _SerialPort = New SerialPort(ComPort, CInt(s(0)), CType(CInt(s(2)), Parity), CInt(s(1)), CType(CInt(s(3)), StopBits)) With {.ReadTimeout = 500}
                _SerialPort.Open()
                StartThread(AddressOf ComReadThread)
            End If
            ' Connecting blocks and the peer may be absent, so it runs on its own thread; Open
            ' reports success before any outgoing connection exists.
            If TcpConnectEnabled Then StartThread(AddressOf ConnectThread)

            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")
            ' The device is marked ready only after every enabled channel has started.
            SetIsReady(True)
            Return True
        Catch ex As Exception
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device failed to open: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            Logger?.Error(ex, "Failed to open: {Exception}")
            ' Closes whatever started before the failure, for example a TCP listener already
            ' running when the COM port fails to open.
            Close()
            Return False
        End Try
    End Function

    Public Overrides Sub Close()
        ' Cleared before the closes below, so the threads those closes wake see it and exit
        ' quietly.
        _IsRunning = False
        Try
            _Listener?.Stop()
            _UdpListener?.Close()
            _UdpSender?.Close()
            _SerialPort?.Close()
            _ConnectClient?.Close()
            ' Closing each socket makes its ServeClient thread's Receive fail or return 0; that
            ' thread then removes the socket from the list itself.
            For Each client In ConnectedClients
                client.Close()
            Next
        Catch ex As Exception
            Logger?.Error(ex, "Error closing: {Exception}")
        End Try
        ' The fields are cleared even after an error, so Send stops using the old objects and the
        ' next Open makes new ones.
        _Listener = Nothing
        _UdpListener = Nothing
        _UdpSender = Nothing
        _SerialPort = Nothing
        _ConnectClient = Nothing
        SetIsReady(False)
        Logger?.Information("Device Closed")
    End Sub

    Private Shared Sub StartThread(work As ThreadStart)
        ' Background threads don't keep the process alive after the server stops.
        Dim t As New Thread(work) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub ListenThread()
        ' A local copy, because Close sets _Listener to Nothing while this thread may still be
        ' blocked in AcceptSocket.
        Dim listener = _Listener
        Do While _IsRunning
            Try
                Dim client = listener.AcceptSocket()
                ' Each connection is served on its own thread, so the loop can go straight back to
                ' accepting.
                StartThread(Sub() ServeClient(client))
            Catch ex As Exception
                If _IsRunning Then
                    Logger?.Error(ex, "Error accepting a TCP connection: {Exception}")
                    ' The pause keeps a repeating accept error from spinning the loop.
                    Thread.Sleep(100)
                End If
            End Try
        Loop
    End Sub

    ''' <summary>Connects out, serves the connection until it ends, and with TcpConnectKeepConnected connects again a second later.</summary>
    Private Sub ConnectThread()
        Do
            Try
                ' A closed TcpClient can't connect again, so each attempt makes a new one; it is
                ' kept in the field so Close can close it.
                _ConnectClient = New TcpClient()
                _ConnectClient.Connect(TcpConnectAddress, TcpConnectPort)
                ' ServeClient blocks until the peer closes or a read fails.
                ServeClient(_ConnectClient.Client)
            Catch ex As Exception
                If _IsRunning Then Logger?.Error(ex, "TCP connect to {Address}:{Port} failed: {Exception}", TcpConnectAddress, TcpConnectPort)
            End Try
            ' With keep-connected on, a connection dropped at time t is retried at t+1 s, and
            ' failed attempts repeat once a second until Close.
            If Not TcpConnectKeepConnected OrElse Not _IsRunning Then Exit Do
            Thread.Sleep(1000)
        Loop While _IsRunning
    End Sub

    ''' <summary>Sends the on-connect command, then reads commands until the peer closes.</summary>
    Private Sub ServeClient(client As Socket)
        ' The socket is registered before the on-connect command is sent, so output changes from
        ' then on also reach this peer.
        SyncLock _Clients
            _Clients.Add(client)
        End SyncLock
        ' The endpoint is taken while the socket is open, for the closing log line.
        Dim peer = client.RemoteEndPoint
        Logger?.Information("Connection from {Peer}", peer)
        Try
            ' Sent as decoded, with no terminator added, so a peer that needs one must get it in
            ' the stored text, for example "...%0D".
            If SendCommandOnConnect Then client.Send(Encoding.UTF8.GetBytes(Decode(OnConnectCommand)))
            ' Each connection keeps its own unfinished text, so a command split across two reads
            ' is joined before matching.
            Dim pending = ""
            Dim buffer(1023) As Byte
            Do
                Dim count = client.Receive(buffer)
                ' Zero bytes means the peer closed the connection gracefully.
                If count = 0 Then Exit Do
                ' isWhole is False, so text after the last terminator waits for the next read.
                Receive(pending, Encoding.UTF8.GetString(buffer, 0, count), peer, False)
            Loop
        Catch ex As Exception
            If _IsRunning Then Logger?.Error(ex, "Error reading from {Peer}: {Exception}", peer)
        End Try
        ' Removed before closing, so Send no longer writes to it.
        SyncLock _Clients
            _Clients.Remove(client)
        End SyncLock
        client.Close()
        Logger?.Information("Connection from {Peer} closed", peer)
    End Sub

    Private Sub UdpListenThread()
        Dim udp = _UdpListener
        Do While _IsRunning
            Try
                ' Receive fills this with the datagram's source, which is then passed on as the
                ' sender.
                Dim sender As New IPEndPoint(IPAddress.Any, 0)
                Dim data = udp.Receive(sender)
                ' A datagram ends its last command even without a terminator.
                Receive("", Encoding.UTF8.GetString(data), sender, True)
            Catch ex As Exception
                If _IsRunning Then
                    Logger?.Error(ex, "Error receiving over UDP: {Exception}")
                    Thread.Sleep(100)
                End If
            End Try
        Loop
    End Sub

    ''' <summary>Mono never raises SerialPort.DataReceived on Linux, so the port is read here.</summary>
    Private Sub ComReadThread()
        ' A local copy, because Close sets _SerialPort to Nothing.
        Dim port = _SerialPort
        Dim pending = ""
        Dim buffer(1023) As Byte
        Do While _IsRunning
            Try
                Dim count = port.Read(buffer, 0, buffer.Length)
                ' A read timeout is caught and ignored, so pending keeps its partial command
                ' across quiet periods.
                Receive(pending, Encoding.UTF8.GetString(buffer, 0, count), Nothing, False)
            Catch ex As TimeoutException
            Catch ex As Exception
                If _IsRunning Then
                    Logger?.Error(ex, "Error reading {Port}: {Exception}", ComPort)
                    Thread.Sleep(100)
                End If
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Adds text to what is pending from the same peer and acts on each whole command. With no
    ''' terminator, or at the end of a datagram, whatever is pending counts as a command.
    ''' </summary>
    Private Sub Receive(ByRef pending As String, text As String, sender As EndPoint, isWhole As Boolean)
        ' pending is passed ByRef, so the caller's buffer keeps the unterminated tail between
        ' calls.
        pending &= text
        ' The terminator is decoded on every call, so a changed terminator applies to the next
        ' text received.
        Dim term = Decode(Terminator)
        Dim commands As New List(Of String)
        If term <> "" Then
            ' With terminator CR and pending "ON 1⏎OFF 2⏎ON", this loop takes the commands "ON 1"
            ' and "OFF 2" and leaves "ON" pending.
            Dim i = pending.IndexOf(term, StringComparison.Ordinal)
            Do While i >= 0
                commands.Add(pending.Substring(0, i))
                pending = pending.Substring(i + term.Length)
                i = pending.IndexOf(term, StringComparison.Ordinal)
            Loop
        End If
        ' With no terminator, each chunk is a command exactly as it was read.
        If term = "" OrElse isWhole Then
            commands.Add(pending)
            pending = ""
        End If
        ' Empty commands, such as the one between two adjacent terminators, are skipped.
        For Each received In commands.Where(Function(c) c <> "")
            Logger?.Information("Received {Command} from {Peer}", received, sender)
            For Each m In MatchLines(received)
                ' MatchLines returns only indexes taken from Lines, so First always finds a line.
                Dim li = Lines.First(Function(l) l.LineIndex = m.LineNumber)
                ' A match on the on text sets the line and a match on the off text clears it. If a
                ' line's on and off texts are equal, the command counts as on.
                ChangeLineState(li, m.OnMatch, If(m.OnMatch, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear), HWStateChange.LineStateChangeSourceEnum.Device, sender?.ToString, sender, True)
            Next
        Next
    End Sub

    ''' <summary>The input lines whose on or off text equals the command.</summary>
    Friend Function MatchLines(command As String) As List(Of VNDLineMatch)
        Dim matches As New List(Of VNDLineMatch)
        ' Only input lines are matched; output lines' texts are used only for sending.
        For Each li In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Input)
            Dim onText As String = Nothing, offText As String = Nothing
            If GetLineTexts(li, onText, offText) AndAlso (command = onText OrElse command = offText) Then
                matches.Add(New VNDLineMatch(li.LineIndex, command = onText, command = offText))
            End If
        Next
        Return matches
    End Function

    ''' <summary>
    ''' A line's on and off text: from the expressions in Single mode, else from the line's own
    ''' command, which counts only within its times. False when the line has none in force now.
    ''' </summary>
    Private Function GetLineTexts(li As Line, ByRef onText As String, ByRef offText As String) As Boolean
        ' Single mode ignores each line's own command and times.
        If StringMatchMode = StringMatchEnum.Single Then
            ' A Nothing expression becomes an empty pattern, giving empty text; an empty command
            ' is never matched and an empty output text is never sent.
            onText = String.Format(If(OnExpression, ""), li.LineIndex)
            offText = String.Format(If(OffExpression, ""), li.LineIndex)
            Return True
        End If
        Dim cmd = li.LineCommand
        If cmd Is Nothing Then Return False
        ' Local time.
        Dim at = Date.Now
        Select Case cmd.TimeType
            Case VNDLineCommand.LineTimeEnum.Always
            Case VNDLineCommand.LineTimeEnum.Specific
                ' Both ends of a window count, on the same weekday only. Monday 09:00–17:00
                ' matches from 09:00:00 through 17:00:00 on Mondays, and a window whose start is
                ' after its end never matches.
                If cmd.Times Is Nothing OrElse Not cmd.Times.Any(Function(t) t.DayOfWeek = at.DayOfWeek AndAlso at.TimeOfDay >= t.StartTime AndAlso at.TimeOfDay <= t.EndTime) Then Return False
            Case Else
                Return False
        End Select
        ' Line commands are URL-decoded, unlike the Single-mode expressions.
        onText = Decode(cmd.OnCommand)
        offText = Decode(cmd.OffCommand)
        Return True
    End Function

    ''' <summary>
    ''' Nothing becomes empty text. WebUtility.UrlDecode turns %xx into characters and "+" into a
    ''' space, so "ON+1%0D" becomes "ON 1" followed by a carriage return.
    ''' </summary>
    Private Shared Function Decode(text As String) As String
        Return WebUtility.UrlDecode(If(text, ""))
    End Function

    Protected Overrides Function ReadInputs() As List(Of HardwareEvent)
        ' Commands arrive on the receiving threads and reach the event sink through ChangeLineState.
        Return Nothing
    End Function

    Friend Overrides Sub WriteOutputs(events As List(Of HardwareEvent))
        For Each ev In events
            ' Only an event for an output line's index (17 to 32 by default) sends anything;
            ' others are skipped.
            Dim li = Lines.FirstOrDefault(Function(l) l.LineIndex = ev.DeviceLineIndex AndAlso l.LineType = HardwareLineTypeEnum.Output)
            Dim onText As String = Nothing, offText As String = Nothing
            Try
                If li IsNot Nothing AndAlso GetLineTexts(li, onText, offText) Then
                    Dim text = If(ev.IsOn, onText, offText)
                    ' An empty text sends nothing, so a line with only an on command sends only
                    ' when it is set.
                    If text <> "" Then Send(Encoding.UTF8.GetBytes(text & Decode(Terminator)))
                End If
            Catch ex As Exception
                Logger?.Error(ex, "Error sending line {Line}: {Exception}", ev.DeviceLineIndex)
            End Try
        Next
    End Sub

    ''' <summary>Sends to every TCP connection, the UDP send address and the COM port.</summary>
    Private Sub Send(data As Byte())
        ' Works on a snapshot; a socket that fails is logged and the others are still sent to.
        For Each client In ConnectedClients
            Try
                client.Send(data)
            Catch ex As Exception
                Logger?.Error(ex, "Error sending over TCP: {Exception}")
            End Try
        Next
        Try
            ' UDP is sent only if UdpSendEnabled was on at Open, and the COM port is written only
            ' if it was opened.
            _UdpSender?.Send(data, data.Length, UdpSendAddress, UdpSendPort)
            _SerialPort?.Write(data, 0, data.Length)
        Catch ex As Exception
            Logger?.Error(ex, "Error sending: {Exception}")
        End Try
    End Sub

    ''' <summary>
    ''' Booleans are written as True or False and enums as integers, so Read can convert them back.
    ''' Times use the "c" format, for example "09:00:00", which the invariant TimeSpan.Parse reads
    ''' back. Only line commands that differ from a blank Always command are written.
    ''' </summary>
    Public Overrides Function GetAdditionalParametersXml() As XElement
        Return <additionalParameters>
                   <tcpListenEnabled><%= TcpListenEnabled %></tcpListenEnabled>
                   <tcpListenPort><%= TcpListenPort %></tcpListenPort>
                   <tcpConnectEnabled><%= TcpConnectEnabled %></tcpConnectEnabled>
                   <tcpConnectAddress><%= TcpConnectAddress %></tcpConnectAddress>
                   <tcpConnectPort><%= TcpConnectPort %></tcpConnectPort>
                   <tcpConnectKeepConnected><%= TcpConnectKeepConnected %></tcpConnectKeepConnected>
                   <udpListenEnabled><%= UdpListenEnabled %></udpListenEnabled>
                   <udpListenPort><%= UdpListenPort %></udpListenPort>
                   <udpSendEnabled><%= UdpSendEnabled %></udpSendEnabled>
                   <udpSendAddress><%= UdpSendAddress %></udpSendAddress>
                   <udpSendPort><%= UdpSendPort %></udpSendPort>
                   <useComPort><%= UseComPort %></useComPort>
                   <comPort><%= ComPort %></comPort>
                   <comPortSettings><%= ComPortSettings %></comPortSettings>
                   <terminator><%= Terminator %></terminator>
                   <sendCommandOnConnect><%= SendCommandOnConnect %></sendCommandOnConnect>
                   <onConnectCommand><%= OnConnectCommand %></onConnectCommand>
                   <stringMatchMode><%= CInt(StringMatchMode) %></stringMatchMode>
                   <onExpression><%= New XCData(If(OnExpression, "")) %></onExpression>
                   <offExpression><%= New XCData(If(OffExpression, "")) %></offExpression>
                   <lineCommands><%= From c In LineCommands
                                     Where c.OnCommand <> "" OrElse c.OffCommand <> "" OrElse c.TimeType <> VNDLineCommand.LineTimeEnum.Always
                                     Select <lineCommand>
                                                <lineNumber><%= c.LineNumber %></lineNumber>
                                                <onCommand><%= c.OnCommand %></onCommand>
                                                <offCommand><%= c.OffCommand %></offCommand>
                                                <timeType><%= CInt(c.TimeType) %></timeType>
                                                <times><%= From t In If(c.Times, New ObservableCollection(Of VNDLineTime))
                                                            Select <time>
                                                                       <dayOfWeek><%= CInt(t.DayOfWeek) %></dayOfWeek>
                                                                       <startTime><%= t.StartTime.ToString("c") %></startTime>
                                                                       <endTime><%= t.EndTime.ToString("c") %></endTime>
                                                                   </time> %></times>
                                            </lineCommand> %></lineCommands>
               </additionalParameters>
    End Function

    ''' <summary>
    ''' A missing element keeps the current value. A value that can't be read ends the read with
    ''' False, keeping the values read before it.
    ''' </summary>
    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        ' A missing node changes nothing.
        If node Is Nothing Then Return False
        Try
            TcpListenEnabled = Read(node, "tcpListenEnabled", TcpListenEnabled)
            TcpListenPort = Read(node, "tcpListenPort", TcpListenPort)
            TcpConnectEnabled = Read(node, "tcpConnectEnabled", TcpConnectEnabled)
            TcpConnectAddress = Read(node, "tcpConnectAddress", TcpConnectAddress)
            TcpConnectPort = Read(node, "tcpConnectPort", TcpConnectPort)
            TcpConnectKeepConnected = Read(node, "tcpConnectKeepConnected", TcpConnectKeepConnected)
            UdpListenEnabled = Read(node, "udpListenEnabled", UdpListenEnabled)
            UdpListenPort = Read(node, "udpListenPort", UdpListenPort)
            UdpSendEnabled = Read(node, "udpSendEnabled", UdpSendEnabled)
            UdpSendAddress = Read(node, "udpSendAddress", UdpSendAddress)
            UdpSendPort = Read(node, "udpSendPort", UdpSendPort)
            UseComPort = Read(node, "useComPort", UseComPort)
            ComPort = Read(node, "comPort", ComPort)
            ComPortSettings = Read(node, "comPortSettings", ComPortSettings)
            Terminator = Read(node, "terminator", Terminator)
            SendCommandOnConnect = Read(node, "sendCommandOnConnect", SendCommandOnConnect)
            OnConnectCommand = Read(node, "onConnectCommand", OnConnectCommand)
            ' The mode is read as an integer and cast, so a number outside the enum is stored as
            ' it is.
            StringMatchMode = CType(Read(node, "stringMatchMode", CInt(StringMatchMode)), StringMatchEnum)
            OnExpression = Read(node, "onExpression", OnExpression)
            OffExpression = Read(node, "offExpression", OffExpression)
            ' A command is kept on its line, so one for a line the device lacks is dropped.
            For Each c In node.<lineCommands>.<lineCommand>
                Dim li = Lines.FirstOrDefault(Function(l) l.LineIndex = CInt(c.<lineNumber>.Value))
                ' Lines not listed in the XML keep their current commands.
                If li Is Nothing Then Continue For
                li.LineCommand = New VNDLineCommand With {
                    .LineNumber = li.LineIndex,
                    .OnCommand = c.<onCommand>.Value,
                    .OffCommand = c.<offCommand>.Value,
                    .TimeType = CType(CInt(c.<timeType>.Value), VNDLineCommand.LineTimeEnum),
                    .Times = New ObservableCollection(Of VNDLineTime)(
                        From t In c.<times>.<time>
                        Select New VNDLineTime With {
                            .DayOfWeek = CType(CInt(t.<dayOfWeek>.Value), DayOfWeek),
                            .StartTime = TimeSpan.Parse(t.<startTime>.Value, CultureInfo.InvariantCulture),
                            .EndTime = TimeSpan.Parse(t.<endTime>.Value, CultureInfo.InvariantCulture)})}
            Next
            ' True only when every element has been read.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts with the invariant culture: "True" becomes a Boolean and "9180" an Integer. An
    ''' empty element gives "" for a String but throws for a number, which makes
    ''' SetAdditionalParametersXml return False.
    ''' </summary>
    Private Shared Function Read(Of T)(node As XElement, name As String, current As T) As T
        Dim e = node.Element(name)
        If e Is Nothing Then Return current
        Return CType(Convert.ChangeType(e.Value, GetType(T), CultureInfo.InvariantCulture), T)
    End Function

End Class
