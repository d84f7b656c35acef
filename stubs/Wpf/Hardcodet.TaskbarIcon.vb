' Stand-in for Hardcodet's WPF NotifyIcon (Hardcodet.Wpf.TaskbarNotification.TaskbarIcon, XAML
' namespace http://www.hardcodet.net/taskbar): an icon in the notification area, shown through
' Windows Forms' NotifyIcon. A left click raises MouseUp; a right click opens the ContextMenu.
Imports System.IO
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

<Assembly: System.Windows.Markup.XmlnsDefinition("http://www.hardcodet.net/taskbar", "Hardcodet.Wpf.TaskbarNotification")>

Namespace Hardcodet.Wpf.TaskbarNotification

    Public Class TaskbarIcon
        Inherits FrameworkElement
        Implements IDisposable

        Private ReadOnly _Icon As New System.Windows.Forms.NotifyIcon()

        ''' <summary>
        ''' The text is cut to 63 characters, the most Windows Forms' NotifyIcon accepts on .NET
        ''' Framework, where a longer value throws.
        ''' </summary>
        Public Shared ReadOnly ToolTipTextProperty As DependencyProperty = DependencyProperty.Register("ToolTipText", GetType(String), GetType(TaskbarIcon),
            New PropertyMetadata(Nothing, Sub(d, e) CType(d, TaskbarIcon)._Icon.Text = Left(If(CStr(e.NewValue), ""), 63)))

        Public Shared ReadOnly IconSourceProperty As DependencyProperty = DependencyProperty.Register("IconSource", GetType(ImageSource), GetType(TaskbarIcon),
            New PropertyMetadata(Nothing, Sub(d, e) CType(d, TaskbarIcon).SetIcon(TryCast(e.NewValue, BitmapSource))))

        Public Property ToolTipText As String
            Get
                Return CStr(GetValue(ToolTipTextProperty))
            End Get
            Set(value As String)
                SetValue(ToolTipTextProperty, value)
            End Set
        End Property

        Public Property IconSource As ImageSource
            Get
                Return CType(GetValue(IconSourceProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(IconSourceProperty, value)
            End Set
        End Property

        Public Sub New()
            Visibility = Visibility.Collapsed
            _Icon.Icon = System.Drawing.SystemIcons.Application
            _Icon.Visible = True
            AddHandler _Icon.MouseUp, AddressOf OnIconMouseUp
            AddHandler Dispatcher.ShutdownStarted, Sub() Dispose()
        End Sub

        Private Sub SetIcon(source As BitmapSource)
            If source Is Nothing Then Return
            Dim encoder As New PngBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(source))
            Using ms As New MemoryStream()
                encoder.Save(ms)
                Using bmp As New System.Drawing.Bitmap(ms)
                    _Icon.Icon = System.Drawing.Icon.FromHandle(bmp.GetHicon())
                End Using
            End Using
        End Sub

        Private Sub OnIconMouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
            If e.Button = System.Windows.Forms.MouseButtons.Right Then
                If ContextMenu IsNot Nothing Then
                    ContextMenu.DataContext = DataContext
                    ContextMenu.Placement = Controls.Primitives.PlacementMode.MousePoint
                    ContextMenu.IsOpen = True
                End If
            Else
                ' Unlike Hardcodet's TaskbarIcon, which raises its own tray events such as
                ' TrayLeftMouseUp, this stub raises only the element's MouseUp, and reports any
                ' button but the right one, middle included, as the left button.
                Me.RaiseEvent(New MouseButtonEventArgs(Mouse.PrimaryDevice, Environment.TickCount, MouseButton.Left) With {.RoutedEvent = MouseUpEvent})
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _Icon.Visible = False
            _Icon.Dispose()
        End Sub
    End Class

End Namespace
