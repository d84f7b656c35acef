' Code-behind for a modal dialog that loads and saves a patch bay through PatchBayViewModel, with
' a separate HWConfigViewModel supplying the hardware server connection. On load it opens that
' connection and has the view model fetch the patch bay from the server. OK saves and closes with
' a true result, and double-clicking a link row runs the view model's edit command.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports Prism.Commands

Namespace HWConfig6
Partial Public Class PatchBayWindow
    Implements INotifyPropertyChanged

#Region " INotifyPropertyChanged "
    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Overloads Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region


    Private _ConfigVm As HWConfigViewModel
    Private _ViewModel As PatchBayViewModel
    Public Property ViewModel As PatchBayViewModel
        Set(value As PatchBayViewModel)
            If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
                _ViewModel = value
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
        Get
            Return _ViewModel
        End Get
    End Property

#Region " Constructor "
    Public Sub New(vm As PatchBayViewModel, configVm As HWConfigViewModel)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ViewModel = vm
        ' Used in the Loaded handler without a null check, so the constructor must be given a
        ' non-null configuration view model.
        _ConfigVm = configVm

    End Sub
#End Region

#Region " Window Themes "
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        If TelerikMethods.Current.IsDarkTheme Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub
#End Region

#Region " Window Load/Close "
    Private Sub PatchBayWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        ' The connection is opened first; only then is HardwareServer read and handed to
        ' GetPatchBay.
        _ConfigVm.OpenServerConnection()
        ViewModel.GetPatchBay(_ConfigVm.HardwareServer)

    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Try
            ViewModel.SavePatchBay()
        Catch ex As Exception
            BRDebug.ReportError(My.Resources.HWConfigResources.ErrSavingPatchBayText, ex, False)
            ' Returning here skips the DialogResult assignment, so the window stays open, with its
            ' edits, after the error is shown.
            Return
        End Try

        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
    End Sub

    Private Sub LinksGridView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles LinksGridView.MouseDoubleClick
        ' The type test ignores double-clicks when nothing, or something other than a link, is
        ' selected. CanExecute is checked so the command's own enabling rule still applies.
        If TypeOf LinksGridView.SelectedItem Is PatchBayLinkViewModel AndAlso ViewModel.EditPatchBayLinkCommand.CanExecute() Then
            ViewModel.EditPatchBayLinkCommand.Execute()
        End If
    End Sub

#End Region

End Class
End Namespace
