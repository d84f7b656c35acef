' Dialog for entering a line command as plain text. A second instance of the same window can be
' opened to produce URL-encoded text. EncodedText is derived from PlainText on every read, and
' writing it decodes back into PlainText, so the two never disagree and both raise change notices.
' EncodeText opens a nested instance with AllowInsertEncoded set, which enlarges the window, and
' on OK writes the nested window's encoded text into this window's PlainText.
Imports System.ComponentModel
Imports System.Windows.Markup
Imports GaldeLio.Common6.UI

Namespace HWConfig6
Public Class VNDLineCommandWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region " Properties "

    Private _AllowInsertEncoded As Boolean
    Public Property AllowInsertEncoded() As Boolean
        Get
            Return _AllowInsertEncoded
        End Get
        Set(ByVal value As Boolean)
            _AllowInsertEncoded = value
            NotifyPropertyChanged("AllowInsertEncoded")

            ' When True the window can grow up to 650 high, starting at 220; when False MinHeight
            ' and MaxHeight are both 120, fixing the height to a single row.
            If _AllowInsertEncoded Then
                Me.MinWidth = 455
                Me.MinHeight = 150
                Me.MaxWidth = 600
                Me.MaxHeight = 650
                Me.Height = 220
            Else
                Me.MinWidth = 455
                Me.MinHeight = 120
                Me.MaxWidth = 600
                Me.MaxHeight = 120
                Me.Height = 120
            End If
        End Set
    End Property

    Private _PlainText As String
    Public Property PlainText() As String
        Get
            Return _PlainText
        End Get
        Set(ByVal value As String)
            If _PlainText Is Nothing OrElse Not _PlainText.Equals(value) Then
                _PlainText = value
                NotifyPropertyChanged("PlainText")
                ' EncodedText has no field of its own, so it must be announced whenever PlainText
                ' changes.
                NotifyPropertyChanged("EncodedText")
            End If
        End Set
    End Property

    Public Property EncodedText() As String
        Get
            ' Computed on each read; for example, PlainText "a b" gives "a+b", because
            ' WebUtility.UrlEncode writes spaces as plus signs.
            Return System.Net.WebUtility.UrlEncode(Me.PlainText)
        End Get
        Set(ByVal value As String)
            ' Decoding turns "+" into spaces and "%xx" sequences into their characters, so "a%2Bb"
            ' becomes "a+b" in PlainText.
            Me.PlainText = System.Net.WebUtility.UrlDecode(value)
            NotifyPropertyChanged("EncodedText")
        End Set
    End Property

#End Region

    Public Sub New()
        InitializeComponent()

        ' Starts in the fixed-height single-line layout, matching AllowInsertEncoded False.
        Me.MinWidth = 455
        Me.MinHeight = 120
        Me.MaxWidth = 600
        Me.MaxHeight = 120
        Me.Height = 120
    End Sub

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        If TelerikMethods.Current.IsDarkTheme() Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub

    Private Sub VNDLineCommandWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Uses the current culture for WPF formatting in bindings instead of the default en-US.
        Me.Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        HelperWpf.DisableMinimizeButton(Me)
        HelperWpf.DisableMaximizeButton(Me)
    End Sub

    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OkButton.Click
        ' Setting DialogResult closes the window and becomes the value that ShowDialog returns.
        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
    End Sub

    Private _EncodeTextCommand As New Prism.Commands.DelegateCommand(AddressOf EncodeText)
    Public ReadOnly Property EncodeTextCommand() As Prism.Commands.DelegateCommand
        Get
            Return _EncodeTextCommand
        End Get
    End Property

    Private Sub EncodeText()
        ' Owner keeps the nested dialog in front of this window while it is open.
        Dim encodeWindow As New VNDLineCommandWindow() With {.Owner = Me}

        encodeWindow.Title = My.Resources.HWConfigResources.InsertEncodedTextText
        ' The nested window starts from this window's current text, so it shows that text together
        ' with its encoded form.
        encodeWindow.PlainText = PlainText
        encodeWindow.AllowInsertEncoded = True

        ' ShowDialog returns a Boolean?; a Nothing result is treated as not OK.
        If encodeWindow.ShowDialog Then

            Dim encText As String = encodeWindow.EncodedText
            ' Each "+" is turned back into a space before the encoded text is stored
            ' in PlainText. A literal plus arrives as "%2B" and is not affected.
            encText = encText.Replace("+", " ")
            PlainText = encText
        End If
    End Sub

End Class
End Namespace
