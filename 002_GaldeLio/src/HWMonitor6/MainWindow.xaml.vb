' Runs the hardware monitor's main window: it builds a view model from a profile name read from
' the command line and passes the user's actions on monitored lines to it. Checking or unchecking
' a checkbox and pressing space in the list all end in the view model's OnLineCheckStateChanged,
' so all three inputs change the same state. The window position is read from the registry on load
' and written back on close unless the window is minimised. Minimising hides the window, and a
' left click on the tray icon then runs the view model's open command. Closing asks for
' confirmation before the view model is shut down.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports GaldeLio.Common6

Namespace HWMonitor6

Partial Public Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged so that bindings to properties of this window, such as ViewModel,
    ''' refresh.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        '' Determine profile to load
        Dim profile As String = "profile1" 'default
        ' The prefix is matched without regard to case, and a later /profile= argument overrides
        ' an earlier one; "/Profile=office" yields "office", with everything after the first "="
        ' kept as typed.
        Dim args As String() = Environment.GetCommandLineArgs()
        For Each arg As String In args
            If arg.ToLower.StartsWith("/profile=") Then
                profile = arg.Substring(arg.IndexOf("=") + 1)
            End If
        Next

        ' Add any initialisation after the InitializeComponent() call.
        Me.ViewModel = New HWMonitorViewModel(profile, Me)
        ' The view model is stored through the ViewModel property, which raises its notification,
        ' before Initialise runs.
        Me.ViewModel.Initialise()

        Me.Title = "Hardware Monitor v6 by GaldeLio"
    End Sub


    ''' <summary>
    ''' Runs once the window's native handle exists, which is when the background hook can be
    ''' attached; in a light theme the window is left as it is.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        ' Added to change background color
        If GaldeLio.Common6.UI.TelerikMethods.Current.IsDarkTheme Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub

    Private Sub MainWindow_Closing(sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Answering No sets e.Cancel and returns before the position is saved and the view model
        ' is shut down.
        DispatchService.InvokeAsync(
           Sub()
               If MessageBox.Show(String.Format(Localisation.My.Resources.GeneralResources.CloseApplicationPromptText, "Hardware Monitor"),
                  GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                   e.Cancel = True
                   Return
               End If
               ' The bounds of a minimised window are not saved, so ReadWindowPosition restores
               ' the last normal position on the next load.
               If Not WindowState = WindowState.Minimized Then
                   WriteWindowPosition(Me, "SOFTWARE\GaldeLio\HardwareService v6\Service Monitor")
               End If
               ' Stops the polling and leaves the service.
               ViewModel.Shutdown()
           End Sub)
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' WPF defaults the element language to en-US, so this makes bound numbers and dates format
        ' in the thread's current culture.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        ReadWindowPosition(Me, "SOFTWARE\GaldeLio\HardwareService v6\Service Monitor")

        SystemTrayIcon.ToolTipText = "Hardware Service Monitor by GaldeLio"

        ' Matches a MINIMISED argument with or without a leading slash, ignoring case and
        ' surrounding spaces; "/minimised" becomes "minimised" and then "MINIMISED". Without a
        ' taskbar button, the tray icon is left as the way back.
        If Environment.GetCommandLineArgs.Any(Function(s As String)
                                                  If s.StartsWith("/") Then
                                                      s = Right(s, s.Length - 1)
                                                  End If
                                                  Return s.ToUpper.Trim = "MINIMISED"
                                              End Function) Then
            WindowState = WindowState.Minimized
            ShowInTaskbar = False
        End If
    End Sub

    Private _ViewModel As HWMonitorViewModel
    Public Property ViewModel() As HWMonitorViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As HWMonitorViewModel)
            ' Assigning the same instance again raises no notification.
            If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
                _ViewModel = value
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only elements whose DataContext is a line view model are passed on; the new state is read
    ''' from the checkbox itself.
    ''' </summary>
    Private Sub CheckBox_Checked(sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim fe As FrameworkElement = TryCast(sender, FrameworkElement)
        If fe IsNot Nothing Then
            If TypeOf fe.DataContext Is HWMonitorLineViewModel Then
                Dim cb As CheckBox = CType(sender, CheckBox)
                ViewModel.OnLineCheckStateChanged(CType(fe.DataContext, HWMonitorLineViewModel), cb.IsChecked.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The view model is always told False here, without reading the box.
    ''' </summary>
    Private Sub CheckBox_Unchecked(sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim fe As FrameworkElement = TryCast(sender, FrameworkElement)
        If fe IsNot Nothing Then
            If TypeOf fe.DataContext Is HWMonitorLineViewModel Then
                ViewModel.OnLineCheckStateChanged(CType(fe.DataContext, HWMonitorLineViewModel), False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Space toggles the IsOn state of the selected line through the view model. The key is marked
    ''' handled even when nothing is selected, so the list's own space handling never runs.
    ''' </summary>
    Private Sub ListBox_PreviewKeyDown(sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Space Then
            Dim lb As ListBox = TryCast(sender, ListBox)
            If lb IsNot Nothing Then
                Dim vm As HWMonitorLineViewModel = TryCast(lb.SelectedItem, HWMonitorLineViewModel)
                If vm IsNot Nothing Then
                    ViewModel.OnLineCheckStateChanged(vm, Not vm.IsOn)
                End If
            End If
            e.Handled = True
        End If
    End Sub

    Private Sub MainWindow_StateChanged(sender As Object, ByVal e As System.EventArgs) Handles Me.StateChanged
        ' After it is hidden, the window comes back only through the tray icon's command.
        If WindowState = WindowState.Minimized Then
            Me.Hide()
        End If
    End Sub

    Private Sub SystemTrayIcon_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles SystemTrayIcon.MouseUp
        ' Only the left button counts, and CanExecute is checked first so a disabled command is
        ' skipped.
        If e.ChangedButton = Input.MouseButton.Left Then
            If ViewModel.OpenHWMonitorCommand.CanExecute Then
                ViewModel.OpenHWMonitorCommand.Execute()
            End If
        End If
    End Sub
End Class

End Namespace
