' Stands in for the devices at the far end of the network devices, so that they can be tried by
' hand: a KMTronic relay board (LAN over UDP, or USB over a serial port) and an AEQ console that
' sends and receives virtual GPIs over UDP port 2001.
Imports System.IO.Ports
Imports System.Threading

Module Program

    ReadOnly Relays(7) As Boolean

    Function Main(args As String()) As Integer
        Select Case If(args.Length > 1, args(0), "")
            Case "kmtronic-udp" : KMTronicUdp(CInt(args(1)))
            Case "kmtronic-serial" : KMTronicSerial(args(1))
            Case "aeq" : AeqConsole(args(1), If(args.Length > 2, args(2), "127.0.0.1"))
            Case Else
                Console.WriteLine("DeviceStandIns kmtronic-udp PORT | kmtronic-serial DEVICE | aeq LISTEN-ADDRESS [SERVER-ADDRESS]")
                Return 1
        End Select
        Return 0
    End Function

    Private Sub SetRelays(mask As Integer)
        For i = 0 To 7
            Relays(i) = (mask And (1 << i)) <> 0
        Next
        Console.WriteLine("Relays: " & String.Join(" ", Relays.Select(Function(r, i) $"{i + 1}:{If(r, "on", "off")}")))
    End Sub

    ''' <summary>The LAN board: "FF0000" is answered with one digit per relay, "FFE0xx" sets the relays to the bits of xx.</summary>
    Private Sub KMTronicUdp(port As Integer)
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
            Console.WriteLine($"KMTronic LAN board on UDP 127.0.0.1:{port}")
            Do
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim text = Encoding.ASCII.GetString(udp.Receive(from))
                If text = "FF0000" Then
                    Dim reply = Encoding.ASCII.GetBytes(String.Concat(Relays.Select(Function(r) If(r, "1", "0"))))
                    udp.Send(reply, reply.Length, from)
                ElseIf text.StartsWith("FFE0") AndAlso text.Length = 6 Then
                    SetRelays(Convert.ToInt32(text.Substring(4), 16))
                End If
            Loop
        End Using
    End Sub

    ''' <summary>The USB board: FF 09 00 is answered with one byte per relay, FF 0A b sets the relays to the bits of b.</summary>
    Private Sub KMTronicSerial(device As String)
        Using port As New SerialPort(device, 9600, Parity.None, 8, StopBits.One)
            port.Open()
            Console.WriteLine($"KMTronic USB board on {device}")
            Do
                If port.ReadByte() <> &HFF Then Continue Do
                Dim command = port.ReadByte()
                Dim value = port.ReadByte()
                If command = 9 Then
                    port.Write(Relays.Select(Function(r) CByte(If(r, 1, 0))).ToArray, 0, 8)
                ElseIf command = &HA Then
                    SetRelays(value)
                End If
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' The console: shows the AEQ_RUN datagrams that reach LISTEN-ADDRESS:2001, and sends one to
    ''' SERVER-ADDRESS:2001 for each typed "LINE on" or "LINE off".
    ''' </summary>
    Private Sub AeqConsole(listenAddress As String, serverAddress As String)
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Parse(listenAddress), 2001))
            Console.WriteLine($"AEQ console on UDP {listenAddress}:2001; type ""LINE on"" or ""LINE off"" to send to {serverAddress}:2001")
            Dim receiver As New Thread(Sub()
                                           Do
                                               Dim from As New IPEndPoint(IPAddress.Any, 0)
                                               Dim data = udp.Receive(from)
                                               If data.Length = 10 AndAlso Encoding.ASCII.GetString(data, 0, 8) = "AEQ_RUN:" Then
                                                   Console.WriteLine($"GPI {data(8)} {If(data(9) = 0, "off", "on")} from {from}")
                                               End If
                                           Loop
                                       End Sub) With {.IsBackground = True}
            receiver.Start()
            Do
                Dim parts = Console.ReadLine()?.Split(" "c)
                If parts Is Nothing Then Exit Do
                If parts.Length <> 2 Then Continue Do
                Dim data = Encoding.ASCII.GetBytes("AEQ_RUN:").Concat({CByte(parts(0)), CByte(If(parts(1) = "on", 1, 0))}).ToArray
                udp.Send(data, data.Length, serverAddress, 2001)
            Loop
        End Using
    End Sub

End Module
