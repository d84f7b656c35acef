Imports GaldeLio.Common6.National.ElroVel.Automation
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.Common6
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq

''' <summary>
''' A device which sends GPI commands over UDP to a Cirrus machine
''' </summary>
''' <remarks></remarks>
<DataContract()>
Public Class SendAEQVirtualGPI
    Inherits DeviceBase2

#Region " Private Data "

    ''' <summary>
    ''' Starts as "" rather than Nothing. The setter's Nothing check avoids calling Equals on a
    ''' Nothing value.
    ''' </summary>
    Private _IPAddress As String = ""

    <DataMember()>
    Public Property IPAddress As String
        Get
            Return _IPAddress
        End Get
        Set(value As String)
            If _IPAddress Is Nothing OrElse Not _IPAddress.Equals(value) Then
                _IPAddress = value
                NotifyPropertyChanged("IPAddress")
            End If
        End Set
    End Property

    Private _udpClient As UdpClient
    Private _IsRunning As Boolean
    ''' <summary>
    ''' Cleared on a send failure so ConnectThread calls Connect again on its next pass.
    ''' </summary>
    Private _isConnected As Boolean


#End Region

#Region " Constructors "

    ''' <summary>
    ''' Public parameterless constructor is needed for serialization
    ''' </summary>
    Public Sub New()

        ___BRDebug.EnterMethod()

        ' Defaults
        Description = "Send To AEQ Virtual GPI"

        InputLineCount = 0
        ExtraInputLineCount = 0
        ' There are 255 outputs with LineIndex 1 to 255, each fitting the single line byte of a
        ' packet.
        OutputLineCount = 255
        ExtraOutputLineCount = 0

        ' Create output lines for this type
        Dim ci As Integer = Me.OutputLineCount
        For i = 1 To ci

            ' Create
            Dim li As New Line
            li.LineType = HardwareLineTypeEnum.Output
            li.ActiveLow = False
            li.Available = True
            With li
                .Color = Color.FromArgb(28, 133, 255).ToArgb
                .Description = "Output Line " & i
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
    ''' <remarks>Just returns a constant, no way to \ need to serialize</remarks>
    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.AeqSendGpi
        End Get
    End Property

    ''' <summary>
    ''' Clearing _IsRunning ends ConnectThread after its current sleep. Close does not wait for it.
    ''' </summary>
    Public Overrides Sub Close()

        ___BRDebug.EnterMethod()

        _IsRunning = False

        If _udpClient IsNot Nothing Then
            Try
                _udpClient.Dispose()

            Catch ex As Exception

                ___BRDebug.AppendException2(ex)
                Logger?.Error(ex, "Error closing UDP client: {Exception}")

            Finally
                _udpClient = Nothing
            End Try
        End If

        Logger?.Information("Device Closed")

        ' Reset so that a later Open connects again.
        _isConnected = False
        SetIsReady(False)

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' There is no input signalling from this device
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overloads Overrides Function ReadInputs() As List(Of HardwareEvent)
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the outputs
    ''' </summary>
    ''' <param name="events"></param>
    ''' <remarks></remarks>
    Friend Overloads Overrides Sub WriteOutputs(events As List(Of HardwareEvent))

        For Each ev In events

            ' Made per event, so each event sends only its own command
            Dim outputCommands As New List(Of List(Of Byte))

            ' Only the first OutputLineCount entries of Lines are scanned. An event whose index
            ' matches none sends nothing.
            For i = 0 To OutputLineCount - 1
                Dim li As Line = Me.Lines(i)
                If ev.DeviceLineIndex = li.LineIndex Then
                    outputCommands.Add(GetOutputCommand(ev.DeviceLineIndex, ev.IsOn))
                End If
            Next

            ' Write it
            If outputCommands.Count Then
                Try
                    For Each l In outputCommands
                        ' Send with no endpoint relies on the Connect done in ConnectThread.
                        ' Before that, Send throws and the error is logged here.
                        _udpClient.Send(l.ToArray, l.Count)
                    Next

                Catch ex As Exception

                    _isConnected = False
                    Logger?.Error(ex, "Error sending over UDP: {Exception}")

                End Try
            End If

        Next

    End Sub

    Private Function GetOutputCommand(lineNumber As Integer, isOn As Boolean) As List(Of Byte)

        Dim cmd As List(Of Byte)

        cmd = Encoding.ASCII.GetBytes(HardwareShared.AeqCommand).ToList()
        ' The line number must fit in one byte. The lines created here are 1 to 255.
        cmd.Add(lineNumber)
        ' CInt(True) is -1 in VB, so Math.Abs gives 1. False gives 0.
        cmd.Add(Math.Abs(CInt(isOn)))
        Return cmd

    End Function

    ''' <summary>
    ''' The device only becomes ready once ConnectThread connects, not here.
    ''' </summary>
    Public Overrides Function Open(logDir As String) As Boolean

        MyBase.Open(logDir)
        InitLog(Path.Combine(logDir, ___BRGeneral.SanitiseFilename(Description, "") & ".log"))
        ___BRDebug.EnterMethod()

        Try

            ' Create UDP socket
            ' Sends from a port the system picks. Port 2001 belongs to the receive device: on Linux a
            ' datagram reaches only one of two sockets bound to the same port.
            _udpClient = New UdpClient()

            ' Connect thread will connect the UdpClient to the endpoint
            ' (with flapping NICs in the APAC VM crashes have been observed 
            '  if server started before the NIC was up and running)
            _IsRunning = True
            ThreadPool.QueueUserWorkItem(AddressOf ConnectThread)

            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")


            Open = True

        Catch ex As Exception

            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device failed to open: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            Logger?.Error(ex, "Failed to open: {Exception}")
            ___BRDebug.AppendException2(ex)

        End Try

        ___BRDebug.ExitMethod()

    End Function

    ''' <summary>
    ''' Retries every second while running. UDP Connect only sets the
    ''' default remote endpoint, so success does not prove the console is reachable.
    ''' </summary>
    Private Sub ConnectThread()
        ' Keep trying to create connection to the IP address supplied

        ___BRDebug.EnterMethod()

        Do


            Try

                If Not _isConnected Then

                    ' Connect the UDP client to the configured address
                    _udpClient.Connect(IPAddress, HardwareShared.DefaultAeqPort)
                    ' Ready follows the connect state and is cleared again on any Connect failure.
                    SetIsReady(True)
                    _isConnected = True
                End If

            Catch ex As Exception

                _isConnected = False
                SetIsReady(False)

            Finally
                If (_IsRunning = True) Then
                    ' wait for next loop
                    Thread.Sleep(1000)
                End If
            End Try

        Loop While _IsRunning

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Returns the IP address as parameter xml
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetAdditionalParametersXml() As XElement

        ' Element names must match those read by SetAdditionalParametersXml.
        Dim node As New XElement(XName.Get("additionalParameters", ""))
        node.Add(New XElement(XName.Get("aeqIpAddress", ""), IPAddress))
        Return node

    End Function


    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean

        ' A Nothing node is the only case that returns False.
        If node Is Nothing Then Return False

        Dim n As XElement = node

        ' Defaults
        If n Is Nothing Then Return False

        ___BRDebug.EnterMethod()

        Try
            ' A missing element throws on .Value. The exception is caught, IPAddress keeps its old
            ' value, and True is still returned.
            IPAddress = n.Descendants(XName.Get("aeqIpAddress", "")).ElementAtOrDefault(0).Value

        Catch
        End Try

        Return True

    End Function

End Class
