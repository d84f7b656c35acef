' Code-behind for a modal dialog that edits one patch bay link view model. The dialog closes with
' a true result only when the model's Validate call finishes without throwing. The window raises
' its own PropertyChanged for ViewModel. Once loaded, it disables its minimize and maximize
' buttons, and under the dark theme it hooks the background before it is shown.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports Prism.Commands

Namespace HWConfig6
Public Class PatchBayLinkWindow
    Implements INotifyPropertyChanged

    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Overloads Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _ViewModel As PatchBayLinkViewModel
    Public Property ViewModel As PatchBayLinkViewModel
        Set(value As PatchBayLinkViewModel)
            ' When no model is set, Equals is never called, so even assigning Nothing raises a
            ' change notification.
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
    Public Sub New(vm As PatchBayLinkViewModel)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        ViewModel = vm
    End Sub
#End Region

#Region " Window Load/Close "
    Private Sub PatchBayLinkWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Uses the thread's current culture, so bindings format numbers and dates in that culture
        ' instead of the XAML default.
        Me.Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        HelperWpf.DisableMinimizeButton(Me)
        HelperWpf.DisableMaximizeButton(Me)
    End Sub
#End Region

#Region " Window Themes "
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        If TelerikMethods.Current.IsDarkTheme Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub
#End Region

#Region " OK / Cancel / Edit Command "
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Try
            ' If Validate throws, DialogResult is never set, so the dialog stays open after the
            ' error is reported.
            ViewModel.Validate()
            DialogResult = True
        Catch ex As Exception
            BRDebug.ReportError(My.Resources.HWConfigResources.ErrSavingPatchBayLinkText, ex, False)
        End Try

    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
    End Sub

#End Region

End Class
End Namespace
