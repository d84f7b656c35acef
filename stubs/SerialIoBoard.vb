' Stand-in for the RS232 I/O board (serial, 1200 baud, commands ended by a carriage return) that
' RS232Device drives. It sits on the far end of a pseudo-terminal pair made by socat: the device
' opens DevicePortName. "!C<directions>" sets the line directions and "!W<value>" the outputs; the
' board sends "!I<value>" when its inputs change, which only a test's own call (SetInputs) does.

Public NotInheritable Class SerialIoBoard
    Implements IDisposable

    Private ReadOnly _Socat As Process
    Private ReadOnly _Port As FileStream
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "serial-board-" & Guid.NewGuid().ToString("N"))

    ''' <summary>The pseudo-terminal the device opens.</summary>
    Public ReadOnly Property DevicePortName As String = Path.Combine(_Folder, "device")
    ''' <summary>The last "!C" directions (set bits are inputs), -1 before any.</summary>
    Public Property Directions As Integer = -1
    ''' <summary>The last "!W" output value, -1 before any.</summary>
    Public Property Outputs As Integer = -1

    Public Sub New()
        Directory.CreateDirectory(_Folder)
        Dim boardEnd = Path.Combine(_Folder, "board")
        _Socat = Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={DevicePortName} pty,raw,echo=0,link={boardEnd}") With {.UseShellExecute = False})
        Dim waited = Stopwatch.StartNew()
        While Not (File.Exists(DevicePortName) AndAlso File.Exists(boardEnd)) AndAlso waited.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(20)
        End While
        _Port = New FileStream(boardEnd, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
        Dim reader As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        reader.Start()
    End Sub

    ''' <summary>Sets the input lines (bit 0 is line 1) as a test's own call; the board reports them.</summary>
    Public Sub SetInputs(value As Integer)
        Dim data = Text.Encoding.ASCII.GetBytes("!I" & value & vbCr)
        _Port.Write(data, 0, data.Length)
        _Port.Flush()
    End Sub

    Private Sub Listen()
        Dim command As New Text.StringBuilder()
        Try
            Dim b = _Port.ReadByte()
            While b >= 0
                If b <> 13 Then
                    command.Append(ChrW(b))
                Else
                    Dim text = command.ToString()
                    If text.StartsWith("!C") Then Directions = CInt(Val(text.Substring(2)))
                    If text.StartsWith("!W") Then Outputs = CInt(Val(text.Substring(2)))
                    command.Clear()
                End If
                b = _Port.ReadByte()
            End While
        Catch
            ' The pseudo-terminal closed.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Port.Close()
        If Not _Socat.HasExited Then _Socat.Kill()
        _Socat.WaitForExit()
        Directory.Delete(_Folder, True)
    End Sub
End Class
