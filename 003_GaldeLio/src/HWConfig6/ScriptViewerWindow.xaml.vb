' Code-behind for a read-only window that shows a PatchBayLink as a script, with JavaScript
' highlighting, in a Windows Forms text editor hosted inside WPF. The script is rebuilt whenever
' ScriptLevel or PatchBayLink changes, and once on load after the editor is created. Changes made
' before loading have no effect until then, because CreateScript returns early while there is no
' editor. CopyCommand copies the displayed text to the clipboard.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.HardwareServiceCore6
Imports ICSharpCode.TextEditor
Imports Prism.Commands

Namespace HWConfig6
Partial Public Class ScriptViewerWindow
    Implements INotifyPropertyChanged

#Region " INotifyPropertyChanged "
    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Overloads Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region
    ''' <summary>
    ''' Created in the Loaded handler, so it stays Nothing until the window has loaded.
    ''' </summary>
    Private _TextEditorControl As TextEditorControl

#Region " Properties "
    Public Enum ScriptLevelEnum
        Service
        Line
    End Enum

    Private _ScriptLevel As ScriptLevelEnum
    Public Property ScriptLevel As ScriptLevelEnum
        Get
            Return _ScriptLevel
        End Get
        Set(value As ScriptLevelEnum)
            ' Setting the same level again neither notifies nor rebuilds the script.
            If Not _ScriptLevel.Equals(value) Then
                _ScriptLevel = value
                NotifyPropertyChanged("ScriptLevel")
                CreateScript()
            End If
        End Set
    End Property

    Private _PatchBayLink As PatchBayLink
    Public Property PatchBayLink As PatchBayLink
        Get
            Return _PatchBayLink
        End Get
        Set(value As PatchBayLink)
            If _PatchBayLink Is Nothing OrElse Not _PatchBayLink.Equals(value) Then
                _PatchBayLink = value
                NotifyPropertyChanged("PatchBayLink")
                CreateScript()
            End If
        End Set
    End Property
#End Region

#Region " Constructor "
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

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
    Private Sub ScriptViewerWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        CreateCodeEditor()
        CreateScript()
    End Sub
#End Region

#Region " Code Editor "
    Private Sub CreateCodeEditor()
        _TextEditorControl = New TextEditorControl()
        ' Placing the Windows Forms editor in FormsHostControl is what makes it appear inside the
        ' WPF layout.
        FormsHostControl.Child = _TextEditorControl
        _TextEditorControl.SetHighlighting("JavaScript")
        _TextEditorControl.IsReadOnly = True
    End Sub

    Private Sub CreateScript()
        If _TextEditorControl IsNot Nothing Then
            ' Service passes True to ToScript and Line passes False. PatchBayLink is read here
            ' without a null check, so it must be set before the window loads.
            _TextEditorControl.Text = PatchBayLink.ToScript(ScriptLevel = ScriptLevelEnum.Service)
            _TextEditorControl.Refresh()
        End If
    End Sub
#End Region

#Region " Copy Command "
    Private _CopyCommand As New DelegateCommand(AddressOf CopyScript)
    Public ReadOnly Property CopyCommand As DelegateCommand
        Get
            Return _CopyCommand
        End Get
    End Property

    Private Sub CopyScript()
        ' Reads the editor directly, so the command works only after the window has loaded and the
        ' editor exists.
        Clipboard.SetText(_TextEditorControl.Text)
    End Sub
#End Region

End Class
End Namespace
