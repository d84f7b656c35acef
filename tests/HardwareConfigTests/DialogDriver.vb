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

    ''' <summary>
    ''' Runs first (such as showing a form), then the message loop until condition holds. A dialog
    ''' that the code under test shows unasked would block them: it is closed once the wait is over,
    ''' and named in the failure.
    ''' </summary>
    Public Sub Pump(condition As Func(Of Boolean), Optional timeoutMs As Integer = 10000, Optional first As Action = Nothing)
        Dim left As String = Nothing
        Using CloseDialogsAfter(timeoutMs + 1000, Sub(names) left = names)
            first?.Invoke()
            Dim met = TestServer.WaitFor(Function()
                                             Application.DoEvents()
                                             Return condition()
                                         End Function, timeoutMs)
            Assert.True(met, If(left Is Nothing, Nothing, "Left open: " & left))
        End Using
    End Sub

    ''' <summary>
    ''' Starts a timer that, ms on, closes the dialogs opened since it started and hands on their
    ''' titles. Mono fires no timer inside its own tick, so this one also fires inside another's.
    ''' </summary>
    Private Function CloseDialogsAfter(ms As Integer, closed As Action(Of String)) As Timer
        Dim known = OpenDialogs()
        Dim t As New Timer With {.Interval = ms}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               Dim left = OpenDialogs().Where(Function(x) Not known.Contains(x)).ToList()
                               closed(String.Join(", ", left.Select(Function(x) x.Text)))
                               left.ForEach(Sub(x) x.Close())
                           End Sub
        t.Start()
        Return t
    End Function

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
        Dim answered = False
        Dim failure As Exception = Nothing
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim d = OpenDialogs().FirstOrDefault(Function(x) Not known.Contains(x))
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
        t.Start()
        Using CloseDialogsAfter(20000, Sub(names) failure = If(failure, New TimeoutException("Left open: " & names)))
            Try
                action()
                Pump(Function() answered)
            Finally
                t.Dispose()
            End Try
        End Using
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
