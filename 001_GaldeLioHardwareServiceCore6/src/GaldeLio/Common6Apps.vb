Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices

' Members of the maker's GaldeLio.Common6 library that the monitor and configuration programs
' call and that need no user interface library.
Namespace Global.GaldeLio.Common6

    Partial Public Module ___BRDebug

        ''' <summary>InitDebug for the running program, named after it.</summary>
        Public Sub InitDebug(args As List(Of String))
            InitDebug(Nothing, args)
        End Sub

        Public Sub EnterMethod2(<CallerMemberName> Optional caller As String = "")
            EnterMethod2(DebugMode.Trace, "", caller)
        End Sub

        Public Sub ExitMethod2(<CallerMemberName> Optional caller As String = "")
            ExitMethod2(DebugMode.Trace, "", caller)
        End Sub

    End Module

    Partial Public Module ___BRGeneral

        ''' <summary>The running program's title: its AssemblyTitle, else its product, else its name.</summary>
        Public Function GetApplicationTitle() As String
            Dim asm = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
            Dim title = asm.GetCustomAttribute(Of AssemblyTitleAttribute)()?.Title
            If String.IsNullOrWhiteSpace(title) Then title = asm.GetCustomAttribute(Of AssemblyProductAttribute)()?.Product
            If String.IsNullOrWhiteSpace(title) Then title = asm.GetName().Name
            Return title
        End Function

        ''' <summary>
        ''' The value after key and separator in source, up to terminator (or the end): for
        ''' ("a.exe /culture=en-GB /x", "/culture", "=", False, " ", True) that is "en-GB"; "" when
        ''' the key is absent.
        ''' </summary>
        Public Function GetStringSection2(source As String, key As String, separator As String, caseSensitive As Boolean, terminator As String, trim As Boolean) As String
            If String.IsNullOrEmpty(source) Then Return ""
            Dim comparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim start = source.IndexOf(key & separator, comparison)
            If start < 0 Then Return ""
            start += (key & separator).Length
            Dim finish = If(String.IsNullOrEmpty(terminator), -1, source.IndexOf(terminator, start, comparison))
            Dim value = If(finish < 0, source.Substring(start), source.Substring(start, finish - start))
            Return If(trim, value.Trim(), value)
        End Function

        ''' <summary>Makes the named culture (e.g. "en-GB") the culture of this and every new thread.</summary>
        Public Sub SetApplicationDefaultCulture(cultureName As String)
            Dim culture = CultureInfo.GetCultureInfo(cultureName)
            CultureInfo.DefaultThreadCurrentCulture = culture
            CultureInfo.DefaultThreadCurrentUICulture = culture
            Threading.Thread.CurrentThread.CurrentCulture = culture
            Threading.Thread.CurrentThread.CurrentUICulture = culture
        End Sub

        ''' <summary>text with each character that a file name can't hold replaced by "_".</summary>
        Public Function SanitiseString(text As String) As String
            Return SanitiseFilename(text, "_")
        End Function

    End Module

    Partial Public Class Metrics

        ''' <summary>Where the metrics would go; nothing is sent, events go to the debug log.</summary>
        Public Class InitMetricsParams
            Public Sub New(connectionString As String, secret As String, developerMode As Boolean)
                Me.ConnectionString = connectionString
                Me.DeveloperMode = developerMode
            End Sub
            Public ReadOnly Property ConnectionString As String
            Public ReadOnly Property DeveloperMode As Boolean
        End Class

        Private _Watcher As New ObjectWatcher(Me)

        Public Sub InitializeApplication(params As InitMetricsParams, applicationName As String)
            _Watcher.TrackEvent("ApplicationStarted", New Dictionary(Of String, String) From {{"Application", applicationName}})
        End Sub

        Public Sub TrackEvent(eventName As String, Optional properties As IDictionary(Of String, String) = Nothing, Optional metrics As IDictionary(Of String, Double) = Nothing)
            _Watcher.TrackEvent(eventName, properties, metrics)
        End Sub

    End Class

End Namespace
