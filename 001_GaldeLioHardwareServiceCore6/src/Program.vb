Imports System.Threading

''' <summary>
''' The server program: starts the hardware server for the profile named by /profile=NAME
''' (default profile1) and stops it on Enter, Ctrl+C or when the process is ended.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Dim profile As String = "profile1"
        For Each arg In args
            If arg.ToLower().StartsWith("/profile=") Then profile = arg.Substring(arg.IndexOf("=") + 1)
        Next

        Dim server As New HardwareServer()
        If Not server.StartServer(profile) Then Return 1

        Dim stopRequested As New ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               stopRequested.Set()
                                           End Sub
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() stopRequested.Set()
        Dim reader As New Thread(Sub()
                                     ' End of input (no console) leaves the other ways to stop.
                                     If Console.ReadLine() IsNot Nothing Then stopRequested.Set()
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        Console.WriteLine("Press Enter to stop the server")
        stopRequested.WaitOne()

        server.StopServer()
        server.Dispose()
        Return 0
    End Function

End Module
