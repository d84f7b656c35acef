Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.CompilerServices

Namespace Global.GaldeLio.Common6

    ''' <summary>
    ''' The debug log. Each entry is a line with the time, the mode and the text, written to the
    ''' file that InitDebug names. Errors are always written; other modes only when /debug is on
    ''' the command line.
    ''' </summary>
    Partial Public Module ___BRDebug

        Public Enum DebugMode
            Verbose
            Trace
            Info
            Information
            Warning
            [Error]
            Errr
            ErrorText
            LongForm
            ReadWrite
            Remote
            Comms
            Server
            Scripts
            Configuration
            Debug
            Mode5
        End Enum

        Public Enum DebugIndent
            None
            Level0
        End Enum

        Private ReadOnly _Lock As New Object()
        Private _LogFile As String
        Private _Depth As Integer

        ''' <summary>True when every mode is written, not only errors.</summary>
        Public Property Enabled As Boolean

        ''' <summary>
        ''' Names the log file: customFilePart (a folder or a file name part) or the program's
        ''' name, under the temporary folder. /debug among args writes every mode.
        ''' </summary>
        Public Sub InitDebug(customFilePart As String, args As List(Of String))
            Enabled = args IsNot Nothing AndAlso args.Any(Function(a) String.Equals(a, "/debug", StringComparison.OrdinalIgnoreCase))
            Dim name = If(String.IsNullOrWhiteSpace(customFilePart), Process.GetCurrentProcess().ProcessName, SanitiseFilename(customFilePart, "_"))
            _LogFile = Path.Combine(Path.GetTempPath(), "GaldeLio", name & ".debug.log")
        End Sub

        <Extension()>
        Public Sub Append(text As String, Optional mode As DebugMode = DebugMode.Verbose, Optional indent As DebugIndent = DebugIndent.None)
            Write(mode, text)
        End Sub

        Public Sub Append(mode As DebugMode, text As String)
            Write(mode, text)
        End Sub

        Public Sub Append2(mode As DebugMode, text As String)
            Write(mode, text)
        End Sub

        Public Sub EnterMethod(Optional text As String = "", <CallerMemberName> Optional caller As String = "")
            Write(DebugMode.Trace, $"> {caller} {text}")
            Threading.Interlocked.Increment(_Depth)
        End Sub

        Public Sub EnterMethod(mode As DebugMode, text As String, <CallerMemberName> Optional caller As String = "")
            EnterMethod2(mode, text, caller)
        End Sub

        Public Sub ExitMethod(mode As DebugMode, text As String, <CallerMemberName> Optional caller As String = "")
            ExitMethod2(mode, text, caller)
        End Sub

        Public Sub EnterMethod2(mode As DebugMode, text As String, <CallerMemberName> Optional caller As String = "")
            Write(mode, $"> {caller} {text}")
            Threading.Interlocked.Increment(_Depth)
        End Sub

        Public Sub ExitMethod(Optional text As String = "", <CallerMemberName> Optional caller As String = "")
            Threading.Interlocked.Decrement(_Depth)
            Write(DebugMode.Trace, $"< {caller} {text}")
        End Sub

        Public Sub ExitMethod2(mode As DebugMode, text As String, <CallerMemberName> Optional caller As String = "")
            Threading.Interlocked.Decrement(_Depth)
            Write(mode, $"< {caller} {text}")
        End Sub

        Public Sub AppendException(ex As Exception)
            Write(DebugMode.Error, ex.ToString())
        End Sub

        Public Sub AppendException(mode As DebugMode, ex As Exception)
            Write(DebugMode.Error, $"{mode}: {ex}")
        End Sub

        Public Sub AppendException2(ex As Exception)
            Write(DebugMode.Error, ex.ToString())
        End Sub

        ''' <summary>
        ''' Logs an error met while doing what context says and returns its message. Unless silent,
        ''' the message also goes to ShowError when a program with a user interface has set it;
        ''' showDetails adds the exception's details to what is shown.
        ''' </summary>
        Public Function ReportError(context As String, ex As Exception, Optional silent As Boolean = False, Optional showDetails As Boolean = False) As String
            Write(DebugMode.Error, $"Error {context}: {ex}")
            Dim message = $"Error {context}: {ex?.Message}"
            If Not silent Then ShowError?.Invoke(If(showDetails, $"{message}{Environment.NewLine}{Environment.NewLine}{ex}", message))
            Return message
        End Function

        ''' <summary>Shows an error to the user; Nothing in a program without a user interface.</summary>
        Public Property ShowError As Action(Of String)

        Private Sub Write(mode As DebugMode, text As String)
            Dim isError = (mode = DebugMode.Error OrElse mode = DebugMode.Errr OrElse mode = DebugMode.ErrorText)
            If Not (Enabled OrElse isError) OrElse _LogFile Is Nothing Then Return
            Try
                SyncLock _Lock
                    Directory.CreateDirectory(Path.GetDirectoryName(_LogFile))
                    File.AppendAllText(_LogFile, $"{Date.Now:yyyy-MM-dd HH:mm:ss.fff} {mode,-8} {text}{Environment.NewLine}")
                End SyncLock
            Catch
                ' Logging never stops the caller.
            End Try
        End Sub

    End Module

    Partial Public Module ___BRGeneral

        ''' <summary>
        ''' The per-machine folder of a profile: the GALDELIO_PROFILES environment variable, or
        ''' GaldeLio/Profiles under the common application data folder, then the profile name.
        ''' </summary>
        Public Function GetLocalFilesDirectory(profileName As String) As String
            Dim root = Environment.GetEnvironmentVariable("GALDELIO_PROFILES")
            If String.IsNullOrEmpty(root) Then
                root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Profiles")
            End If
            Return Path.Combine(root, If(profileName, ""))
        End Function

        ''' <summary>Replaces each character that a file name can't hold with replacement.</summary>
        Public Function SanitiseFilename(name As String, replacement As String) As String
            Dim bad = Path.GetInvalidFileNameChars().Concat({"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c}).ToArray()
            Dim sb As New Text.StringBuilder()
            For Each c In If(name, "")
                If bad.Contains(c) Then sb.Append(replacement) Else sb.Append(c)
            Next
            Return sb.ToString()
        End Function

    End Module

    Public Module ModGeneral

        ''' <summary>True when both are the same IP end point (address and port).</summary>
        Public Function CompareTo(a As EndPoint, b As EndPoint) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Equals(b)
        End Function

        ''' <summary>value limited to minimum..maximum.</summary>
        Public Function ToRange(value As Double, minimum As Double, maximum As Double) As Double
            Return Math.Min(Math.Max(value, minimum), maximum)
        End Function

        <Extension()>
        Public Function ToInvariantString(Of T As IFormattable)(value As T) As String
            Return value.ToString(Nothing, CultureInfo.InvariantCulture)
        End Function

    End Module

    ''' <summary>The one HttpClient that scripts send their requests through.</summary>
    Public NotInheritable Class HttpController
        Public Shared ReadOnly Property Instance As New HttpClient()
    End Class

End Namespace

Namespace Global.GaldeLio.Common6

    Partial Public Class Metrics

    ''' <summary>
    ''' Usage metrics of one object. Events are written to the debug log; nothing is sent over the
    ''' network. Timer fires every Interval so that the owner can report its statistics.
    ''' </summary>
    Public Class ObjectWatcher
        Implements IDisposable

        Public Class TimerElapsedEventArgs
            Inherits EventArgs
        End Class

        Public Event Timer(sender As ObjectWatcher, e As TimerElapsedEventArgs)

        Private ReadOnly _Name As String
        Private ReadOnly _Timer As Threading.Timer

        Public Sub New(owner As Object, Optional interval As TimeSpan = Nothing)
            _Name = If(owner Is Nothing, "", owner.GetType().Name)
            If interval = TimeSpan.Zero Then interval = TimeSpan.FromHours(1)
            _Timer = New Threading.Timer(Sub() RaiseEvent Timer(Me, New TimerElapsedEventArgs()), Nothing, interval, interval)
        End Sub

        Public Sub TrackEvent(eventName As String, Optional properties As IDictionary(Of String, String) = Nothing, Optional metrics As IDictionary(Of String, Double) = Nothing)
            Dim parts As New List(Of String)
            If properties IsNot Nothing Then parts.AddRange(properties.Select(Function(p) $"{p.Key}={p.Value}"))
            If metrics IsNot Nothing Then parts.AddRange(metrics.Select(Function(p) $"{p.Key}={p.Value.ToString(CultureInfo.InvariantCulture)}"))
            ___BRDebug.Append(DebugMode.Info, $"Metrics {_Name}.{eventName} {String.Join(", ", parts)}")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _Timer.Dispose()
        End Sub
    End Class

    End Class

End Namespace
