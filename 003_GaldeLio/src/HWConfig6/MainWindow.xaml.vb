' Hosts the configuration UI and owns its view model, which it builds with a reference to itself
' and flags to ignore the service when "/IgnoreService" is passed. The ViewModel property raises a
' change notification when a different instance is assigned. On load, the window adopts the
' current culture and disables its minimise and maximise buttons, and in a dark theme it hooks its
' background once the window handle exists.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Markup
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI

Namespace HWConfig6
Public Class MainWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _ViewModel As HWConfigViewModel

    Public Sub New()
        InitializeComponent()
        Dim l = New HWConfigViewModel(Me)
        ' Each argument is compared exactly and case-sensitively, including argument 0, which is
        ' the executable path.
        For Each ss In Environment.GetCommandLineArgs.ToList
            If ss = "/IgnoreService" Then
                l.IgnoreService = True
            End If
        Next
        ViewModel = l
    End Sub

    ''' <summary>
    ''' just a property with a setter that tells other stuff to update themselves
    ''' </summary>
    Public Property ViewModel As HWConfigViewModel
        Get
            Return (_ViewModel)
        End Get
        Set(ByVal Value As HWConfigViewModel)
            ' The first assignment always notifies; later ones notify only when Equals reports a
            ' different value.
            If (_ViewModel Is Nothing) OrElse
             (Not (_ViewModel.Equals(Value))) Then
                _ViewModel = Value
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
    End Property

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Setting Language to the thread culture makes bindings format numbers and dates in that
        ' culture instead of en-US.
        Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        DisableMinimizeButton(Me)
        DisableMaximizeButton(Me)
    End Sub

    ''' <summary>
    ''' The background hook runs here because this is the point where the window's native handle has
    ''' been created.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
        If TelerikMethods.Current.IsDarkTheme Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub

End Class
End Namespace
