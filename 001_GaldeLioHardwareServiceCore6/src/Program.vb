Imports System.Threading

''' <summary>
''' The server program: starts the hardware server for the profile named by /profile=NAME
''' (default profile1) and stops it on Enter, Ctrl+C, SIGINT or SIGTERM.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        ' Windows' service manager starts the program with no user session; mono-service runs it in
        ' an application domain of its own (Mono's UserInteractive is always False).
        If Not Environment.UserInteractive AndAlso (Type.GetType("Mono.Runtime") Is Nothing OrElse Not AppDomain.CurrentDomain.IsDefaultAppDomain()) Then
            ServiceProcess.ServiceBase.Run(New HardwareService())
            Return 0
        End If
        Dim profile As String = ProfileName(args)

        Dim server As New HardwareServer()
        If Not server.StartServer(profile) Then Return 1

        Dim stopRequested As New ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               stopRequested.Set()
                                           End Sub
        Dim reader As New Thread(Sub()
                                     ' End of input (no console) leaves the other ways to stop.
                                     If Console.ReadLine() IsNot Nothing Then stopRequested.Set()
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        Console.WriteLine("Press Enter to stop the server")
        Dim signals = TerminationSignals()
        For Each signal In signals
            Dim watcher As New Thread(Sub() If signal.WaitOne() Then stopRequested.Set()) With {.IsBackground = True}
            watcher.Start()
        Next
        stopRequested.WaitOne()

        server.StopServer()
        server.Dispose()
        For Each signal In signals
            signal.Dispose()
        Next
        ' Once Main returns, Mono waits for its pool threads, and one that misses the wake-up holds the
        ' process for up to a minute after the server has stopped; so the program ends here.
        Environment.Exit(0)
        Return 0
    End Function

    ''' <summary>The profile named by /profile=NAME (any case), else profile1.</summary>
    Friend Function ProfileName(args As String()) As String
        Dim profile As String = "profile1"
        For Each arg In args
            If arg.ToLower().StartsWith("/profile=") Then profile = arg.Substring(arg.IndexOf("=") + 1)
        Next
        Return profile
    End Function

    ''' <summary>
    ''' SIGTERM and SIGINT as wait handles where Mono's Mono.Posix is at hand (none elsewhere).
    ''' </summary>
    Private Function TerminationSignals() As WaitHandle()
        Dim signalType = Type.GetType("Mono.Unix.UnixSignal, Mono.Posix, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756")
        If signalType Is Nothing Then Return {}
        Dim signumType = signalType.Assembly.GetType("Mono.Unix.Native.Signum")
        Return {"SIGTERM", "SIGINT"}.Select(Function(name) CType(Activator.CreateInstance(signalType, [Enum].Parse(signumType, name)), WaitHandle)).ToArray()
    End Function

End Module
