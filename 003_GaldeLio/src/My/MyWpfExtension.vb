' Compiled only when the project's My type isn't Empty, this gives WPF code shortcuts under the My
' namespace: the running application cast to the project's own type, per-thread Computer, User and
' Log objects, and a Windows object that hands out one lazily built instance per window type. Each
' window property getter passes its backing field to Create__Instance__, which builds the window
' only when the field is Nothing and stores the result back. Repeated reads therefore return the
' same window until it is cleared. A thread-static table records which window types are
' mid-construction, so a constructor that reads its own property fails fast instead of recursing.
' Setting a window property to Nothing goes through Dispose__Instance__, which empties the field
' so the next read builds a new window.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider hands out a lazily created instance per thread, so the properties below
        ''' never share one object across threads.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        Friend ReadOnly Property Application() As HWConfig6.Application
            Get
                ' The cast yields Nothing when no WPF Application is running, and throws
                ' InvalidCastException if the current application is some other Application
                ' subclass.
                Return CType(Global.System.Windows.Application.Current, HWConfig6.Application)
            End Get
        End Property

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Provides access to the Windows in this project by type.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' The MyWindows object is itself per thread, so a window cached through it on one
                ' thread is not seen from another thread.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Each window listed below gets its own property, made and dropped through the create and
        ''' dispose methods.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' Returns the given instance untouched when it exists; otherwise constructs a new T
            ''' while T is marked as under construction in s_WindowBeingCreated.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    ' A key for T means this call came from inside T's own constructor. For
                    ' example, MainWindow's constructor reading My.Windows.MainWindow while
                    ' m_MainWindow is still Nothing would otherwise recurse without end.
                    If s_WindowBeingCreated IsNot Nothing Then
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' This is the first creation on this thread; the table is thread-static,
                        ' so each thread starts without one.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Runs even when the constructor throws, so a failed build doesn't leave T
                        ' flagged and block every later attempt with the InvalidOperationException
                        ' above.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' ByRef lets this clear the caller's backing field directly; only the reference is
                ' dropped, and the next getter read builds a new window.
                instance = Nothing
            End Sub

            ''' <summary>
            ''' ThreadStatic keeps the in-construction set separate per thread, so two threads
            ''' building the same window type don't trip each other's check.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Equals, GetHashCode and ToString only forward to Object; the attribute keeps them
            ''' out of the editor's member lists for My.Windows.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                ' Hides Object.GetType for Friend callers and always answers GetType(MyWindows).
                Return GetType(MyWindows)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' Returns the instance of the About window.
            ''' </summary>
            Public Property AboutWindow() As HWMonitor6.AboutDialog
                Get
                    ' Writing the result back caches the new window, so later reads return this
                    ' same instance.
                    Me.m_AboutWindow = MyWindows.Create__Instance__(Me.m_AboutWindow)
                    Return Me.m_AboutWindow
                End Get
                Set(ByVal value As HWMonitor6.AboutDialog)
                    ' Assigning the value already held is a no-op, including assigning Nothing
                    ' when nothing is cached.
                    If value Is Me.m_AboutWindow Then Return
                    If value IsNot Nothing Then
                        ' Only Nothing may be assigned; any other window is rejected rather than
                        ' replacing the cached one.
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Me.m_AboutWindow)
                End Set
            End Property

            ''' <summary>
            ''' Backing field filled by the getter on first read; it stays Nothing until then or
            ''' after being cleared.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_AboutWindow As HWMonitor6.AboutDialog

            ''' <summary>
            ''' Returns the instance of the MainWindow Window.
            ''' </summary>
            Public Property MainWindow() As HWConfig6.MainWindow
                Get
                    ' Same lazy create-and-cache pattern as AboutWindow; reading this property
                    ' from MainWindow's own constructor throws InvalidOperationException.
                    Me.m_MainWindow = MyWindows.Create__Instance__(Me.m_MainWindow)
                    Return Me.m_MainWindow
                End Get
                Set(ByVal value As HWConfig6.MainWindow)
                    If value Is Me.m_MainWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Clears m_MainWindow, so the next read of MainWindow constructs a fresh
                    ' window.
                    Me.Dispose__Instance__(Me.m_MainWindow)
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_MainWindow As HWConfig6.MainWindow

            ''' <summary>
            ''' Returns the instance of the ScriptViewerWindow Window.
            ''' </summary>
            Public Property ScriptViewerWindow() As HWConfig6.ScriptViewerWindow
                Get
                    ' Built on the first read and then cached in m_ScriptViewerWindow for later
                    ' reads.
                    Me.m_ScriptViewerWindow = MyWindows.Create__Instance__(Me.m_ScriptViewerWindow)
                    Return Me.m_ScriptViewerWindow
                End Get
                Set(ByVal value As HWConfig6.ScriptViewerWindow)
                    If value Is Me.m_ScriptViewerWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' After this, m_ScriptViewerWindow is Nothing and the getter will build a new
                    ' window.
                    Me.Dispose__Instance__(Me.m_ScriptViewerWindow)
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ScriptViewerWindow As HWConfig6.ScriptViewerWindow

            ''' <summary>
            ''' Returns the instance of the VNDLineCommandWindow Window.
            ''' </summary>
            Public Property VNDLineCommandWindow() As HWConfig6.VNDLineCommandWindow
                Get
                    ' Built on the first read and then cached; the same recursion guard applies to
                    ' its constructor.
                    Me.m_VNDLineCommandWindow = MyWindows.Create__Instance__(Me.m_VNDLineCommandWindow)
                    Return Me.m_VNDLineCommandWindow
                End Get
                Set(ByVal value As HWConfig6.VNDLineCommandWindow)
                    If value Is Me.m_VNDLineCommandWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Clears m_VNDLineCommandWindow so the next read constructs a fresh instance.
                    Me.Dispose__Instance__(Me.m_VNDLineCommandWindow)
                End Set
            End Property

            ''' <summary>
            ''' Backing field that holds whatever the getter last built; it is reset only through
            ''' the setter above or by direct assignment.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_VNDLineCommandWindow As HWConfig6.VNDLineCommandWindow
        End Class

    End Module

End Namespace

#End If
