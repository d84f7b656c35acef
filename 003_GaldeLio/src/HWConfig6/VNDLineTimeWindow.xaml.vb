' Dialog that edits the time windows of a VNDLineCommand. The add and remove commands change
' LineCommand.Times directly, so the caller sees the changes whichever button closes the window;
' OK and Cancel only set DialogResult. A new entry is built from the day combo and the two masked
' time fields. Removal works on the row bound to SelectedLineTime, and changing that selection
' refreshes whether Remove is enabled.
Imports System.ComponentModel
Imports System.Windows.Markup
Imports GaldeLio.HardwareServiceCore6
Imports GaldeLio.Common6.UI

Namespace HWConfig6
Public Class VNDLineTimeWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region " Properties "

    Private _LineCommand As VNDLineCommand
    Public Property LineCommand() As VNDLineCommand
        Get
            Return _LineCommand
        End Get
        Set(ByVal value As VNDLineCommand)
            If _LineCommand Is Nothing OrElse Not _LineCommand.Equals(value) Then
                _LineCommand = value
                NotifyPropertyChanged("LineCommand")

            End If
        End Set
    End Property

    Private _SelectedLineTime As VNDLineTime
    Public Property SelectedLineTime() As VNDLineTime
        Get
            Return _SelectedLineTime
        End Get
        Set(ByVal value As VNDLineTime)
            If _SelectedLineTime Is Nothing OrElse Not _SelectedLineTime.Equals(value) Then
                _SelectedLineTime = value
                NotifyPropertyChanged("SelectedLineTime")
                ' Only the remove command depends on the selection, so only its CanExecute is
                ' refreshed.
                RemoveLineTimeCommand.RaiseCanExecuteChanged()

            End If
        End Set
    End Property

#End Region

    Sub New(ByVal command As VNDLineCommand)
        InitializeComponent()

        LineCommand = command

    End Sub

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        If TelerikMethods.Current.IsDarkTheme() Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub

    Private _AddLineTimeCommand As New Prism.Commands.DelegateCommand(AddressOf AddLineTime)
    Public ReadOnly Property AddLineTimeCommand As Prism.Commands.DelegateCommand
        Get
            Return _AddLineTimeCommand
        End Get
    End Property

    Private Sub AddLineTime()
        Dim newLT As New VNDLineTime()
        ' With no selection, SelectedValue is Nothing and converts to DayOfWeek.Sunday, the enum's
        ' zero value.
        newLT.DayOfWeek = CType(Me.DayCombo.SelectedValue, DayOfWeek)
        ' The parse result is not checked: text that does not parse, such as an empty mask, leaves
        ' StartTime at TimeSpan.Zero (00:00).
        TimeSpan.TryParse(Me.MaskStartTime.Text, newLT.StartTime)

        ' Parsed the same way, and not compared with StartTime before the entry is added.
        TimeSpan.TryParse(Me.MaskEndTime.Text, newLT.EndTime)

        LineCommand.Times.Add(newLT)
    End Sub

    Private _RemoveLineTimeCommand As New Prism.Commands.DelegateCommand(AddressOf RemoveLineTime, AddressOf CanRemoveLineTime)
    Public ReadOnly Property RemoveLineTimeCommand As Prism.Commands.DelegateCommand
        Get
            Return _RemoveLineTimeCommand
        End Get
    End Property

    Private Sub RemoveLineTime()
        ' Removes the first entry in Times equal to the selection; the command cannot run with no
        ' selection, because CanRemoveLineTime returns False then.
        LineCommand.Times.Remove(SelectedLineTime)
    End Sub

    Private Function CanRemoveLineTime() As Boolean
        Return SelectedLineTime IsNot Nothing
    End Function

#Region " Window Events "


    Private Sub VNDLineTimeWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyClass.Loaded
        ' Uses the current culture so bound values such as times are formatted the local way.
        Me.Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        HelperWpf.DisableMinimizeButton(Me)
        HelperWpf.DisableMaximizeButton(Me)
    End Sub

    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OkButton.Click
        ' Closes the dialog; the changes to Times are already applied, so this only reports the
        ' user's choice.
        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
    End Sub

#End Region

End Class

End Namespace
