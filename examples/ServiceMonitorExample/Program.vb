''' <summary>
''' Shows the service log dialog the way a program that holds a connection to the hardware server
''' does: connect a Connection, hand it to frmConnections, show the dialog.
''' Arguments: [tcpPort (default 12542)] [connection reference].
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim c As New Connection(If(args.Length > 1, args(1), "Service log example"))
        c.Server.Address = "127.0.0.1"
        If args.Length > 0 Then c.Server.Port = CInt(args(0))
        Dim rc = c.Connect()
        If rc <> HardwareReturnCodeEnum.OK Then
            Console.Error.WriteLine($"Connect to 127.0.0.1:{c.Server.Port}: {rc} {c.LastError}")
            Return 1
        End If
        ' A caller keeps its connection alive: the server drops clients silent for 2.5 minutes.
        Using f As New frmConnections With {.HardwareConnection = c}, t As New Timer With {.Interval = 30000, .Enabled = True}
            AddHandler t.Tick, Sub() c.Ping()
            f.ShowDialog()
        End Using
        c.Disconnect()
        Return 0
    End Function
End Module
