Imports System.Reflection

''' <summary>
''' Drives the dialogs as a user would: the dialog's own profile (profile1) points at the test
''' server, the message loop is pumped, and the next modal dialog (a message box, a file dialog or
''' one of the dialogs' own) is answered.
''' </summary>
Public Module DialogDriver

    ''' <summary>Writes profile1's configuration file, which the dialogs read the server's port from.</summary>
    Public Sub PointDialogsAt(ts As TestServer)
        Dim file = Path.Combine(Path.GetDirectoryName(ts.ProfileFolder), "profile1", "Hardware Service v6", "HardwareService6.xml")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, $"<galdeLio.HardwareService6><tcpPort>{ts.Port}</tcpPort></galdeLio.HardwareService6>")
    End Sub

    Public Sub Pump(condition As Func(Of Boolean), Optional timeoutMs As Integer = 10000)
        Assert.True(TestServer.WaitFor(Function()
                                           Application.DoEvents()
                                           Return condition()
                                       End Function, timeoutMs))
    End Sub

    Public Function Find(Of T As Control)(f As Control, name As String) As T
        Return CType(f.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Every control of type T on f, in layout order.</summary>
    Public Function All(Of T As Control)(f As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In f.Controls
            If TypeOf c Is T Then found.Add(CType(c, T))
            found.AddRange(All(Of T)(c))
        Next
        Return found
    End Function

    ''' <summary>A Friend control or menu item of the form that has no place in its Controls.</summary>
    Public Function Member(Of T)(f As Object, name As String) As T
        Return CType(f.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), T)
    End Function

    ''' <summary>Calls one of the form's own handlers or methods.</summary>
    Public Function Run(f As Object, name As String, ParamArray args As Object()) As Object
        Return f.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, args)
    End Function

    ''' <summary>
    ''' Runs answer on the next dialog that opens, while action (which opens it) runs. A dialog that
    ''' is still open 20 seconds on, or whose answer throws, is closed and the test fails, so a
    ''' dialog that nobody answers never blocks the run.
    ''' </summary>
    Public Sub Answering(answer As Action(Of Form), action As Action)
        Dim known = OpenDialogs()
        Dim fresh = Function() OpenDialogs().Where(Function(x) Not known.Contains(x)).ToList()
        Dim answered = False
        Dim failure As Exception = Nothing
        Dim t As New Timer With {.Interval = 100}
        ' Mono fires no timer inside its own tick, so a second timer closes what is left open.
        Dim watchdog As New Timer With {.Interval = 20000}
        AddHandler t.Tick, Sub()
                               Dim d = fresh().FirstOrDefault()
                               If d Is Nothing OrElse answered Then Return
                               answered = True
                               t.Stop()
                               Try
                                   answer(d)
                               Catch ex As Exception
                                   failure = ex
                                   d.Close()
                               End Try
                           End Sub
        AddHandler watchdog.Tick, Sub()
                                      watchdog.Stop()
                                      Dim left = fresh()
                                      failure = If(failure, New TimeoutException("Left open: " & String.Join(", ", left.Select(Function(x) x.Text))))
                                      left.ForEach(Sub(x) x.Close())
                                  End Sub
        t.Start()
        watchdog.Start()
        Try
            action()
            Pump(Function() answered)
        Finally
            t.Dispose()
            watchdog.Dispose()
        End Try
        If failure IsNot Nothing Then Throw failure
    End Sub

    ''' <summary>
    ''' The modal dialogs on screen. Mono lists no forms in Application.OpenForms and has no active
    ''' form without a window manager, so they are found among its windows.
    ''' </summary>
    Private Function OpenDialogs() As List(Of Form)
        Dim hwnd = GetType(Form).Assembly.GetType("System.Windows.Forms.Hwnd")
        Dim windows = CType(hwnd.GetField("windows", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), Collections.Hashtable)
        SyncLock windows.SyncRoot
            Return windows.Values.Cast(Of Object).Select(Function(h) Control.FromHandle(CType(hwnd.GetProperty("Handle").GetValue(h), IntPtr))).
                OfType(Of Form).Where(Function(x) x.Modal AndAlso x.Visible).Distinct().ToList()
        End SyncLock
    End Function

    ''' <summary>Presses the dialog's button with this caption (message boxes say "Yes", "OK"...).</summary>
    Public Sub Press(d As Form, caption As String)
        All(Of Button)(d).First(Function(b) b.Text.Replace("&", "") = caption).PerformClick()
    End Sub

End Module
