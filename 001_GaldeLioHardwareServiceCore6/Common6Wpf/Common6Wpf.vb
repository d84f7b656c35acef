Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports Telerik.Windows.Controls

' The members of the maker's GaldeLio.Common6 library that need WPF.
Namespace GaldeLio.Common6

    Public Module TaskExtensions
        ''' <summary>
        ''' Waits for task and throws its exception. On a thread with a dispatcher the dispatcher keeps
        ''' running meanwhile, so a task that completes on that thread (a WebView2 call) can finish.
        ''' </summary>
        <Extension()>
        Public Sub [Await](task As Task)
            ' FromThread returns Nothing on a thread that has no dispatcher (a thread-pool thread,
            ' say), and such a caller simply blocks in GetResult below.
            Dim dispatcher = Threading.Dispatcher.FromThread(Threading.Thread.CurrentThread)
            ' A task that has already completed skips the nested loop and goes straight to
            ' GetResult.
            If dispatcher IsNot Nothing AndAlso Not task.IsCompleted Then
                Dim frame As New DispatcherFrame()
                ' The continuation runs on the default scheduler, not on this thread. It can
                ' therefore end the frame while this thread is inside PushFrame; setting Continue
                ' to False makes PushFrame return.
                task.ContinueWith(Sub(t) frame.Continue = False, TaskScheduler.Default)
                Threading.Dispatcher.PushFrame(frame)
            End If
            ' GetAwaiter().GetResult() rethrows the task's own exception rather than an
            ' AggregateException.
            task.GetAwaiter().GetResult()
        End Sub
    End Module

    Public NotInheritable Class DispatchService
        ''' <summary>Runs action on the UI thread: at once when called there, else queued.</summary>
        Public Shared Function InvokeAsync(action As Action) As Task
            ' Without a WPF Application, CurrentDispatcher gives the calling thread's own
            ' dispatcher, so CheckAccess is true and the action always runs inline.
            Dim dispatcher = If(Application.Current?.Dispatcher, Threading.Dispatcher.CurrentDispatcher)
            If dispatcher.CheckAccess() Then
                action()
                Return Task.CompletedTask
            End If
            ' The returned task completes once the action has run on the UI thread, and any
            ' exception from the action surfaces through that task.
            Return dispatcher.InvokeAsync(action).Task
        End Function
    End Class

    Public Module WindowPositions
        ''' <summary>Restores the size, place and state that WriteWindowPosition stored under registryKey (HKCU).</summary>
        Public Sub ReadWindowPosition(window As Window, registryKey As String)
            ' The key is opened read-only. When it does not exist, nothing has been stored yet and
            ' the window keeps its own size and place.
            Using key = Registry.CurrentUser.OpenSubKey(registryKey, False)
                If key Is Nothing Then Return
                ' Each missing value falls back to the window's current value, so a partly written
                ' key still restores what it has.
                Dim width = CDbl(key.GetValue("Width", window.Width))
                Dim height = CDbl(key.GetValue("Height", window.Height))
                Dim left = CDbl(key.GetValue("Left", window.Left))
                Dim top = CDbl(key.GetValue("Top", window.Top))
                ' A place that is no longer on the desktop (a screen removed) is not restored.
                If left + width > SystemParameters.VirtualScreenLeft AndAlso left < SystemParameters.VirtualScreenLeft + SystemParameters.VirtualScreenWidth AndAlso
                   top >= SystemParameters.VirtualScreenTop AndAlso top < SystemParameters.VirtualScreenTop + SystemParameters.VirtualScreenHeight Then
                    ' Example: on a desktop from 0 to 1920 wide, Left -300 with Width 400 ends at
                    ' 100 > 0 and is kept, while Left 1920 is dropped. Manual is set because
                    ' otherwise the startup location would override Left and Top.
                    window.WindowStartupLocation = WindowStartupLocation.Manual
                    window.Left = left
                    window.Top = top
                End If
                ' A fixed-size window keeps its designed size; only its place and state are
                ' restored.
                If window.ResizeMode <> ResizeMode.NoResize Then
                    window.Width = width
                    window.Height = height
                End If
                ' Only Maximized is restored, so a window that was closed while minimized reopens
                ' in the normal state.
                If CStr(key.GetValue("State", "")) = WindowState.Maximized.ToString() Then window.WindowState = WindowState.Maximized
            End Using
        End Sub

        ''' <summary>
        ''' CreateSubKey opens the key or creates it. Values are stored as invariant-culture text,
        ''' so "1024.5" reads the same on any culture.
        ''' </summary>
        Public Sub WriteWindowPosition(window As Window, registryKey As String)
            Using key = Registry.CurrentUser.CreateSubKey(registryKey)
                ' When the window is maximized or minimized, Left, Top and the actual sizes
                ' describe that state, so RestoreBounds supplies the normal-state rectangle that
                ' ReadWindowPosition applies before maximizing again.
                Dim bounds = If(window.WindowState = WindowState.Normal, New Rect(window.Left, window.Top, window.ActualWidth, window.ActualHeight), window.RestoreBounds)
                key.SetValue("Left", bounds.Left.ToString(Globalization.CultureInfo.InvariantCulture))
                key.SetValue("Top", bounds.Top.ToString(Globalization.CultureInfo.InvariantCulture))
                key.SetValue("Width", bounds.Width.ToString(Globalization.CultureInfo.InvariantCulture))
                key.SetValue("Height", bounds.Height.ToString(Globalization.CultureInfo.InvariantCulture))
                key.SetValue("State", window.WindowState.ToString())
            End Using
        End Sub
    End Module

End Namespace

Namespace GaldeLio.Common6.UI

    Public Module HelperWpf
        ''' <summary>
        ''' These are the standard Win32 style index and the minimize and maximize box bits of the
        ''' window style.
        ''' </summary>
        Private Const GWL_STYLE As Integer = -16
        Private Const WS_MAXIMIZEBOX As Integer = &H10000
        Private Const WS_MINIMIZEBOX As Integer = &H20000

        <DllImport("user32.dll")>
        Private Function GetWindowLong(hWnd As IntPtr, index As Integer) As Integer
        End Function

        <DllImport("user32.dll")>
        Private Function SetWindowLong(hWnd As IntPtr, index As Integer, newLong As Integer) As Integer
        End Function

        ''' <summary>Tells every DelegateCommand property of owner to have its CanExecute asked again.</summary>
        Public Sub RaiseAllDelegateCommandCanExecutes(owner As Object)
            ' Public and non-public instance properties are scanned, so commands held in private
            ' properties are included.
            For Each p In owner.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                ' Indexed properties are skipped because GetValue without index arguments would
                ' throw on them.
                If GetType(Prism.Commands.DelegateCommandBase).IsAssignableFrom(p.PropertyType) AndAlso p.GetIndexParameters().Length = 0 Then
                    ' A command property that holds Nothing is passed over by the ?. operator.
                    TryCast(p.GetValue(owner), Prism.Commands.DelegateCommandBase)?.RaiseCanExecuteChanged()
                End If
            Next
        End Sub

        Public Sub DisableMinimizeButton(window As Window)
            RemoveStyle(window, WS_MINIMIZEBOX)
        End Sub

        Public Sub DisableMaximizeButton(window As Window)
            RemoveStyle(window, WS_MAXIMIZEBOX)
        End Sub

        Private Sub RemoveStyle(window As Window, style As Integer)
            ' The handle is zero until the window has its HWND, which happens when it is first
            ' shown.
            Dim handle = New WindowInteropHelper(window).Handle
            If handle = IntPtr.Zero Then
                ' The style change is retried once SourceInitialized fires, at which point the
                ' HWND exists.
                AddHandler window.SourceInitialized, Sub() RemoveStyle(window, style)
                Return
            End If
            ' And Not clears only the given bit and keeps every other style bit.
            SetWindowLong(handle, GWL_STYLE, GetWindowLong(handle, GWL_STYLE) And Not style)
        End Sub

        ''' <summary>The colour as one number, alpha in the top byte: opaque red is &amp;HFFFF0000.</summary>
        Public Function ToArgb(colour As Color) As Integer
            ' Example: A FF, R 12, G 34, B 56 gives &HFF123456. Any alpha of &H80 or more makes
            ' the Integer negative.
            Return (CInt(colour.A) << 24) Or (CInt(colour.R) << 16) Or (CInt(colour.G) << 8) Or colour.B
        End Function

        ''' <summary>Shows an error message over the application's windows (___BRDebug.ShowError).</summary>
        Public Sub ShowError(message As String)
            ' The box is queued onto the UI thread, so ShowError can be called from any thread.
            ' The caller does not wait for the box to close, because the returned task is
            ' discarded.
            DispatchService.InvokeAsync(Sub() MessageBox.Show(message, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error))
        End Sub
    End Module

    ''' <summary>The application's theme: BRBlack is dark, BRWhite light.</summary>
    Public Class TelerikMethods
        Public Enum ThemeEnum
            BRWhite
            BRBlack
        End Enum

        ''' <summary>
        ''' This is the shared instance that SetTheme updates and that other code reads for the
        ''' current theme.
        ''' </summary>
        Public Shared ReadOnly Property Current As New TelerikMethods()

        Public Property Theme As ThemeEnum = ThemeEnum.BRWhite

        Public ReadOnly Property IsDarkTheme As Boolean
            Get
                Return Theme = ThemeEnum.BRBlack
            End Get
        End Property

        ''' <summary>Loads the theme's palette and makes its colours the application's window and control colours.</summary>
        Public Shared Sub SetTheme(theme As ThemeEnum, mergedDictionaries As ObjectModel.Collection(Of ResourceDictionary))
            ' Theme is set first because IsDarkTheme, read on the next line, depends on it.
            Current.Theme = theme
            ' LoadPreset changes the shared Office2019Palette.Palette that the following lines and
            ' HookWindowForBackground read.
            Office2019Palette.LoadPreset(If(Current.IsDarkTheme, ColorVariation.Dark, ColorVariation.Light))
            Dim palette = Office2019Palette.Palette
            ' Overriding the SystemColors keys makes the plain WPF controls that use system
            ' brushes follow the theme.
            Dim colours As New ResourceDictionary()
            colours(SystemColors.WindowBrushKey) = New SolidColorBrush(palette.MainBackgroundColor)
            colours(SystemColors.ControlBrushKey) = New SolidColorBrush(palette.AlternativeBackgroundColor)
            colours(SystemColors.WindowTextBrushKey) = New SolidColorBrush(palette.MainForegroundColor)
            colours(SystemColors.ControlTextBrushKey) = New SolidColorBrush(palette.MainForegroundColor)
            colours(SystemColors.HighlightBrushKey) = New SolidColorBrush(palette.AccentBackgroundColor)
            ' Each call adds one more dictionary. Later merged dictionaries take precedence, so
            ' the latest theme wins.
            mergedDictionaries.Add(colours)
        End Sub
    End Class

    Public NotInheritable Class BackgroundColourManager
        ''' <summary>Paints the window, and the area behind its content, in the theme's background colour.</summary>
        Public Shared Sub HookWindowForBackground(window As Window)
            ' The palette is read as it stands, so SetTheme has to run first for the theme's
            ' colour to apply.
            Dim colour = Office2019Palette.Palette.MainBackgroundColor
            window.Background = New SolidColorBrush(colour)
            ' Before the window has an HWND there is no source, and only Background gets set.
            Dim source = TryCast(PresentationSource.FromVisual(window), HwndSource)
            ' The composition target's colour is what shows behind the content before it renders
            ' or while it is being resized.
            If source IsNot Nothing Then source.CompositionTarget.BackgroundColor = colour
        End Sub
    End Class

    ''' <summary>Shows the wait cursor until disposed, or until DisableCursorOverride is set.</summary>
    Public Class WaitCursor
        Implements IDisposable

        ''' <summary>
        ''' Field initialisers run before the constructor body, so the earlier override is captured
        ''' before Wait replaces it.
        ''' </summary>
        Private ReadOnly _Previous As Cursor = Mouse.OverrideCursor

        Public Sub New()
            Mouse.OverrideCursor = Cursors.Wait
        End Sub

        Private _DisableCursorOverride As Boolean
        Public Property DisableCursorOverride As Boolean
            Get
                Return _DisableCursorOverride
            End Get
            Set(value As Boolean)
                _DisableCursorOverride = value
                ' True clears the override so normal cursors show; false puts Wait back. Dispose
                ' still restores the captured cursor either way.
                Mouse.OverrideCursor = If(value, Nothing, Cursors.Wait)
            End Set
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Mouse.OverrideCursor = _Previous
        End Sub
    End Class

    ''' <summary>Usage metrics of one window: opened, closed and the events its code reports.</summary>
    Public Class WindowWatcher
        Inherits Metrics.ObjectWatcher

        Public Sub New(window As Window)
            MyBase.New(window)
            ' The base watcher is named after the window's type, so events log as, for example,
            ' "MainWindow.Opened".
            AddHandler window.Loaded, Sub() TrackEvent("Opened")
            AddHandler window.Closed, Sub()
                                          TrackEvent("Closed")
                                          ' Disposing on Closed stops the base class's timer once
                                          ' the window has gone.
                                          Dispose()
                                      End Sub
        End Sub

        Public Sub UserClickedOk()
            TrackEvent("OkClicked")
        End Sub
    End Class

End Namespace
