' Wraps one line of a hardware device for display and editing in the WPF configuration window.
' Assigning Line derives a numbered description and a display colour from it. The colour is kept
' in step both ways: setting Colour writes the packed value back to the line, and a Color change
' reported by the line recomputes Colour. Two Prism commands open modal dialogs owned by the
' parent window to edit the line's timing command and its script, changing the line only when the
' dialog is confirmed.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports GaldeLio.HardwareServiceCore6
Imports Newtonsoft.Json
Imports Prism.Commands

Namespace HWConfig6
    Public Class HWLineViewModel
        Implements INotifyPropertyChanged


        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Private _device As DeviceBase
        Private _Window As Window

        ''' <summary>
        ''' Line is assigned first, so description and colour are ready at once; _device and _Window
        ''' are read only later, when a command runs.
        ''' </summary>
        Public Sub New(device As DeviceBase, theLine As Line, parent As Window)
            Me.Line = theLine
            _device = device
            _Window = parent
        End Sub

        Private WithEvents _Line As Line

        Public Property Line As Line
            Get
                Return _Line
            End Get
            Set(value As Line)
                If (_Line Is Nothing OrElse Not _Line.Equals(value)) Then
                    _Line = value
                    NotifyPropertyChanged(NameOf(Line))
                    If _Line Is Nothing Then
                        LineDescription = Nothing
                    Else
                        ' For example LineIndex 3 with Description Door gives 3: Door.
                        LineDescription = $"{_Line.LineIndex}: {_Line.Description}"
                    End If

                    SetColour()

                End If
            End Set
        End Property

        ''' <summary>
        ''' Unpacks Line.Color as RGB: bits 16 to 23 red, 8 to 15 green, 0 to 7 blue, with higher
        ''' bits discarded and alpha fixed at 255. For example &amp;HFF8000 gives red 255, green
        ''' 128, blue 0.
        ''' </summary>
        Private Sub SetColour()
            If _Line Is Nothing Then
                Colour = Colors.Transparent
            Else
                Dim red As Integer = (Line.Color >> 16) And 255
                Dim green As Integer = (Line.Color >> 8) And 255
                Dim blue As Integer = Line.Color And 255
                Colour = Color.FromArgb(255, red, green, blue)
            End If
        End Sub

        Private _brush As SolidColorBrush
        Public Property Brush As SolidColorBrush
            Get
                Return _brush
            End Get
            Set(value As SolidColorBrush)
                If (_brush Is Nothing OrElse Not _brush.Equals(value)) Then
                    _brush = value
                    NotifyPropertyChanged(NameOf(Brush))
                End If
            End Set
        End Property

        Private _Colour As Color
        Public Property Colour As Color
            Get
                Return _Colour
            End Get
            Set(value As Color)
                ' A new colour also replaces Brush and is written back to the line. If the line
                ' then reports a Color change, SetColour runs again, and this equality check ends
                ' the round trip when it yields the same colour.
                If Not _Colour.Equals(value) Then
                    _Colour = value
                    NotifyPropertyChanged(NameOf(Colour))

                    Brush = New SolidColorBrush(_Colour)
                    If Line IsNot Nothing Then
                        Line.Color = HelperWpf.ToArgb(_Colour)
                    End If

                End If
            End Set
        End Property

        Private _IsOn As Boolean
        Public Property IsOn As Boolean
            Get
                Return _IsOn
            End Get
            Set(value As Boolean)
                ' A bindable flag only; nothing in this class sets it.
                If Not _IsOn.Equals(value) Then
                    _IsOn = value
                    NotifyPropertyChanged(NameOf(IsOn))
                End If
            End Set
        End Property

        Private _LineDescription As String
        Public Property LineDescription As String
            Get
                Return _LineDescription
            End Get
            Set(value As String)
                If (_LineDescription Is Nothing OrElse Not _LineDescription.Equals(value)) Then
                    _LineDescription = value
                    NotifyPropertyChanged(NameOf(LineDescription))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Built once per view model without a CanExecute predicate, so Prism always reports it
        ''' executable.
        ''' </summary>
        Private _EditLineTimeCommand As DelegateCommand(Of HWLineViewModel) = New DelegateCommand(Of HWLineViewModel)(AddressOf EditLineTime)

        Public ReadOnly Property EditLineTimeCommand() As DelegateCommand(Of HWLineViewModel)
            Get
                Return _EditLineTimeCommand
            End Get
        End Property

        ''' <summary>
        ''' The line view model arrives as the command parameter, and its Line is the one edited.
        ''' </summary>
        Private Sub EditLineTime(arg As HWLineViewModel)

            'we don't want to actually change it unless we much, so create a copy of the settings
            Dim LineCommand = JsonConvert.DeserializeObject(Of VNDLineCommand)(JsonConvert.SerializeObject(arg.Line.LineCommand))


            Dim d As New VNDLineTimeWindow(LineCommand) With {.Owner = _Window}
            ' GetValueOrDefault turns a Nothing result into False, so only an explicit True copies
            ' back these four fields; other edits to the copy are dropped.
            If d.ShowDialog().GetValueOrDefault() Then
                arg.Line.LineCommand.OnCommand = LineCommand.OnCommand
                arg.Line.LineCommand.OffCommand = LineCommand.OffCommand
                arg.Line.LineCommand.TimeType = LineCommand.TimeType
                arg.Line.LineCommand.Times = LineCommand.Times
            End If
        End Sub

        Private _EditLineScriptCommand As DelegateCommand(Of HWLineViewModel) = New DelegateCommand(Of HWLineViewModel)(AddressOf EditLineScript)

        Public ReadOnly Property EditLineScriptCommand() As DelegateCommand(Of HWLineViewModel)
            Get
                Return _EditLineScriptCommand
            End Get
        End Property

        ''' <summary>
        ''' The editor is titled with the device and line descriptions and seeded with the current
        ''' script; cancelling leaves the script unchanged.
        ''' </summary>
        Private Sub EditLineScript(arg As HWLineViewModel)
            Dim d As New MonacoEditorWindow(MonacoEditorWindow.ScriptTypeEnum.SpecificLineChanged, _device.Description, Line.Description) With {.Owner = _Window}
            d.Script = arg.Line.Script
            If d.ShowDialog().GetValueOrDefault() = True Then
                Me.Line.Script = d.Script
            End If
        End Sub

        ''' <summary>
        ''' Only Color is handled, so outside colour changes reach Colour and Brush, while a changed
        ''' Description does not refresh LineDescription.
        ''' </summary>
        Private Sub _Line_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Line.PropertyChanged
            If e.PropertyName = NameOf(Line.Color) Then
                SetColour()
            End If
        End Sub
    End Class
End Namespace
