Imports GaldeLio.Common6.National.ElroVel.Automation
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Threading
Imports GaldeLio.Common6
Imports System.Xml.Linq

''' <summary>
''' A device which receives GPI commands over UDP from a Cirrus machine
''' </summary>
''' <remarks></remarks>
<DataContract()>
Public Class ReceiveAEQVirtualGPO
    Inherits DeviceBase2

#Region " Private Data "

    Private _UdpClient As UdpClient
    Private _IsRunning As Boolean

    ''' <summary>
    ''' An event used to ensure the socket is disposed
    ''' </summary>
    ''' <remarks></remarks>
    Private _ThreadEvent As ManualResetEvent

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Public parameterless constructor is required for serialization
    ''' </summary>
    Public Sub New()

        ___BRDebug.EnterMethod()

        ' Defaults
        Description = "Receive From AEQ Virtual GPO"
        ' There are 255 inputs because the packet carries the line number in one byte.
        InputLineCount = 255
        ExtraInputLineCount = 0
        OutputLineCount = 0
        ExtraOutputLineCount = 0

        ' Create input lines for this type
        Dim ci As Integer = Me.InputLineCount
        ' Lines are 1-based: LineIndex runs from 1 to 255, so a received line byte of 0 matches no
        ' line.
        For i = 1 To ci

            ' Create
            Dim li As New Line
            li.LineType = HardwareLineTypeEnum.Input
            li.ActiveLow = False
            li.Available = True
            With li
                .Color = Color.FromArgb(97, 132, 62).ToArgb
                .Description = "Input Line " & i
                .LineIndex = i
            End With
            Me.Lines.Add(li)

        Next


        ___BRDebug.ExitMethod()

    End Sub


#End Region

    ''' <summary>
    ''' Inherited Property which returns the type of device
    ''' </summary>
    ''' <remarks>Just returns a constant, no way to \ not need to serialize</remarks>
    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.AeqReceiveGpo
        End Get
    End Property

    ''' <summary>
    ''' Order matters. Clearing _IsRunning first makes the receive thread treat the exception from
    ''' closing the socket as expected and leave its loop.
    ''' </summary>
    Public Overrides Sub Close()

        ___BRDebug.EnterMethod()

        'Signal threads to stop
        _IsRunning = False

        If _UdpClient IsNot Nothing Then
            ' Closing unblocks Receive in ReceiveThread. WaitOne then waits at most a second
            ' for the thread to set the event.
            _UdpClient.Close()

            ' wait for the thread to exit
            _ThreadEvent.WaitOne(1000)

            ' Clean up
            Try
                _UdpClient.Dispose()
            Catch ex As Exception
                Dim msg As String

                msg = $"Error disposing UDP client: {ex.Message}"
                ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.None)
                Logger?.Error(ex, "Error closing UDP client: {Exception}")

            Finally
                ' Cleared even if Dispose throws, so a later Open creates a fresh client.
                _UdpClient = Nothing
            End Try
        End If

        If _ThreadEvent IsNot Nothing Then
            Try
                _ThreadEvent.Dispose()
            Catch ex As Exception
                Dim msg As String

                msg = $"Error disposing thread event: {ex.Message}"
                ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.None)
                Logger?.Error(ex, "Error closing UDP thread: {Exception}")

            Finally
                _ThreadEvent = Nothing
            End Try
        End If


        SetIsReady(False)

        Logger?.Information("Device Closed")

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' There is no input signalling from this device
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overloads Overrides Function ReadInputs() As List(Of HardwareEvent)
        ' Input arrives through the receive thread and ParseInput, not through polling.
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread. A receive error while running is logged and followed by a 100
    ''' ms pause, then the loop carries on. The event is set on exit so Close can stop waiting.
    ''' </summary>
    Private Sub ReceiveThread()

        ___BRDebug.EnterMethod()

        Dim ep As IPEndPoint = Nothing

        Try

            Do
                Try

                    ' ep receives the sender's endpoint. Packets are accepted from any sender.
                    Dim buffer() As Byte = _UdpClient.Receive(ep)

                    ParseInput(buffer)


                Catch ex As Exception

                    If _IsRunning Then
                        Logger?.Error(ex, "Error receiving over UDP: {Exception}")

                        ' Snooze for a little while
                        Thread.Sleep(100)

                    Else
                        ' Don't care about this error because I'm closing the device and I expect it
                    End If

                End Try

            Loop While _IsRunning

        Catch ex As Exception

            ___BRDebug.AppendException2(ex)
            Logger?.Error(ex, "Error reading UDP: {Exception}")

        Finally
            ' Exiting, set the event
            If _ThreadEvent IsNot Nothing Then
                _ThreadEvent.Set()
            End If

        End Try

        ___BRDebug.ExitMethod()

    End Sub

    Private Sub ParseInput(buffer() As Byte)

        Dim msg As String = Encoding.ASCII.GetString(buffer)

        If msg.StartsWith(HardwareShared.AeqCommand) Then

            Dim lineNum As Byte
            ' Convert.ToBoolean(Byte) is True for any nonzero value, so action 2 also means on.
            ' Only 0 means off.
            Dim [on] As Boolean

            ' Other messages with the prefix but a different length are ignored.
            If buffer Is Nothing OrElse buffer.Count <> 10 Then
                ___BRDebug.Append2(DebugMode.Warning, $"Not processing '{msg}': not correct length")
                Exit Sub
            End If

            ' Get the line number
            lineNum = buffer(8)

            ' OK to determine the 'on / off state I just need to check the last bit of the 'action' byte.
            ' It contains 0 when turning off, and 1 when turning on.
            [on] = Convert.ToBoolean(buffer(9))

            ' Find the line in the device which corresponds to the line number received via UDP
            Dim l As Line = (From li In Lines
                                Where li.LineIndex = lineNum).FirstOrDefault

            ' Did we get one?
            If l IsNot Nothing Then

                ' On maps to Active and off to Inactive, reported as a device-sourced change.
                ChangeLineState(l, [on], If([on], HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear), HWStateChange.LineStateChangeSourceEnum.Device, Nothing, Nothing, True)

            Else

                ' Unknown line numbers, such as 0, are only logged.
                ___BRDebug.Append2(DebugMode.Warning, $"Line {lineNum} not found")

            End If

        End If

    End Sub


    ''' <summary>
    ''' There is no output from this device
    ''' </summary>
    ''' <param name="events"></param>
    ''' <remarks></remarks>
    Friend Overloads Overrides Sub WriteOutputs(events As List(Of HardwareEvent))
        ' Nothing to do
    End Sub


    ''' <summary>
    ''' Listens on UDP port 2001.
    ''' </summary>
    Public Overrides Function Open(logDir As String) As Boolean

        MyBase.Open(logDir)
        InitLog(Path.Combine(logDir, ___BRGeneral.SanitiseFilename(Description, "") & ".log"))
        ___BRDebug.EnterMethod()

        Try
            ' Create UDP socket
            _UdpClient = New UdpClient(System.Net.Sockets.AddressFamily.InterNetwork)
            ' Socket options must be set before Bind. They let this port be shared, and the send
            ' device also binds 2001.
            _UdpClient.ExclusiveAddressUse = False
            _UdpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)

            ' Get the network interface to bind to
            Dim addy As IPAddress = Nothing
            Dim ep As IPEndPoint

            ' An empty or unparseable bind address falls back to all interfaces.
            If IPAddress.TryParse(HardwareServer.UdpBindAddress, addy) Then
                ep = New IPEndPoint(addy, HardwareShared.DefaultAeqPort)
            Else
                ep = New IPEndPoint(IPAddress.Any, HardwareShared.DefaultAeqPort)
            End If

            ' Bind to the local port
            _UdpClient.Client.Bind(ep)

            ' Create thread event
            _ThreadEvent = New ManualResetEvent(False)

            ' We started (set first, so the thread does not end at once)
            _IsRunning = True

            ' Start the thread
            ThreadPool.QueueUserWorkItem(AddressOf ReceiveThread)

            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")

            SetIsReady(True)

            ' Only reached when every step succeeds. Otherwise the function returns its default,
            ' False.
            Open = True

        Catch ex As Exception

            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device failed to open: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            Logger?.Error(ex, "Failed to open: {Exception}")
            ___BRDebug.AppendException2(ex)

        End Try

        ___BRDebug.ExitMethod()

    End Function


    ''' <summary>
    ''' There are no additional parameters
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetAdditionalParametersXml() As System.Xml.Linq.XElement

        ' Nothing to do
        Return Nothing

    End Function

    ''' <summary>
    ''' Takes no parameters, so any node, including Nothing, is accepted.
    ''' </summary>
    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        'Nothing to do
        Return True
    End Function


End Class
