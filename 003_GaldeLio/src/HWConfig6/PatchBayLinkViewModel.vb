' Wraps one PatchBayLink for editing in a WPF window. It offers the enabled devices and their
' lines as selectable lists and writes every selection straight back into the link. The
' constructor turns the link's stored device references and line indices into device objects and
' HWLineViewModel instances. It does this through the same property setters the UI uses, so
' PatchBayLink must be assigned first. Each device setter rebuilds its line list, and each line
' setter stores the chosen LineIndex. Validate checks the whole selection, and GenerateScript runs
' it before opening the script viewer.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.BRExtensions
Imports GaldeLio.HardwareServiceCore6
Imports Prism.Commands
Imports GaldeLio.My.Resources

Namespace HWConfig6
Public Class PatchBayLinkViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "ctor"

    ''' <summary>
    ''' The parent window becomes the owner passed to every HWLineViewModel and to the script viewer
    ''' dialog.
    ''' </summary>
    Public Sub New(link As PatchBayLink, devices As IEnumerable(Of DeviceBase), parent As Window)
        _Parent = parent
        ' This must come before any device or line assignment, because those setters write into
        ' PatchBayLink.
        PatchBayLink = link

        ' Only enabled devices are offered. The query is deferred, so each use
        ' below enumerates devices again.
        Dim workingDevices = devices.Where(Function(dev) dev.Availability.Equals(DeviceBase.AvailabilityEnum.Enabled))

        ' If a referenced device is not enabled, no match is found. The setter then receives
        ' Nothing and writes 0 back into the link's Device1Reference.
        Device1 = workingDevices.Where(Function(dev) dev.DeviceReference = link.Device1Reference).FirstOrDefault
        Device2 = workingDevices.Where(Function(dev) dev.DeviceReference = link.Device2Reference).FirstOrDefault

        If Device1 IsNot Nothing Then
            Lines1 = New ObservableCollection(Of HWLineViewModel)(Device1.Lines.Select(Function(li) New HWLineViewModel(Me.Device1, li, _Parent)))
            ' This lookup runs only when Device1 was found. If no line has the stored index, Line1
            ' receives Nothing and Line1Reference is rewritten to 0. For example, a stored index 7
            ' on a device whose lines are 0 to 3 becomes 0.
            Line1 = Lines1.Where(Function(vm) vm.Line.LineIndex = link.Line1Reference).FirstOrDefault
        End If

        If Device2 IsNot Nothing Then
            Lines2 = New ObservableCollection(Of HWLineViewModel)(Device2.Lines.Where(Function(li) li.LineType = HardwareLineTypeEnum.Input).Select(Function(li) New HWLineViewModel(Me.Device2, li, _Parent)))
            ' Lines2 holds only input lines, so a stored Line2Reference that names an output line
            ' finds no match and is rewritten to 0.
            Line2 = Lines2.Where(Function(vm) vm.Line.LineIndex = link.Line2Reference).FirstOrDefault
        End If

        ActivationDevices = New ObservableCollection(Of DeviceBase)(workingDevices)
        ' The ActivationDevice setter fills ActivationLines, which the next lookup then searches.
        ' If no enabled device matches, ActivationDeviceIndex is written as 0.
        ActivationDevice = workingDevices.Where(Function(dev) dev.DeviceReference = link.ActivationDeviceIndex).FirstOrDefault
        If ActivationDevice IsNot Nothing Then
            ' Activation lines are not filtered by type. If no line matches, ActivationLineNumber
            ' is written as -1.
            ActivationLine = ActivationLines.Where(Function(vm) vm.Line.LineIndex = link.ActivationLineNumber).FirstOrDefault
        End If

        ' When the link's value equals the backing field's default, the setter does nothing, and
        ' the link keeps its value anyway.
        ActivationType = link.ActivationType
        Direction = link.Direction

        Devices1 = New ObservableCollection(Of DeviceBase)(workingDevices)
        ' The second end is offered only on devices that have at least one input line. This
        ' matches the filter the Device2 setter applies to Lines2.
        Devices2 = New ObservableCollection(Of DeviceBase)(workingDevices.Where(Function(dev) dev.Lines.Any(Function(li) li.LineType = HardwareLineTypeEnum.Input)))

        ' IsValid is computed once, from the lookups above; none of the selection setters
        ' recompute it.
        IsValid = Line1 IsNot Nothing AndAlso Line2 IsNot Nothing
    End Sub

#End Region

#Region "Events & Properties"

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The property name is passed as a plain string and must match the bound property's name
    ''' exactly.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' This owner window is kept for dialogs and for the line view models built whenever a device
    ''' changes.
    ''' </summary>
    Private _Parent As Window

#End Region

    Private _IsValid As Boolean
    Public Property IsValid As Boolean
        Get
            Return _IsValid
        End Get
        Private Set(value As Boolean)
            ' The event is raised only on an actual change.
            If Not _IsValid.Equals(value) Then
                _IsValid = value
                NotifyPropertyChanged("IsValid")
            End If
        End Set
    End Property

    Private _ActivationType As PatchBayLink.ActivationTypeEnum
    Public Property ActivationType As PatchBayLink.ActivationTypeEnum
        Get
            Return _ActivationType
        End Get
        Set(value As PatchBayLink.ActivationTypeEnum)
            If Not _ActivationType.Equals(value) Then
                _ActivationType = value
                NotifyPropertyChanged("ActivationType")
                ' The notification goes out before the link is updated, so a handler reading
                ' PatchBayLink.ActivationType during the event still sees the old value.
                Me.PatchBayLink.ActivationType = _ActivationType
            End If
        End Set
    End Property

    Private _Direction As PatchBayLink.DirectionEnum
    Public Property Direction As PatchBayLink.DirectionEnum
        Get
            Return _Direction
        End Get
        Set(value As PatchBayLink.DirectionEnum)
            If Not _Direction.Equals(value) Then
                _Direction = value
                NotifyPropertyChanged("Direction")
                ' As with ActivationType, the link is written after listeners are notified.
                Me.PatchBayLink.Direction = _Direction
            End If
        End Set
    End Property

    Private _PatchBayLink As PatchBayLink
    Public Property PatchBayLink As PatchBayLink
        Get
            Return _PatchBayLink
        End Get
        Set(value As PatchBayLink)
            ' A Nothing backing field always takes the new value. Otherwise Equals decides, and
            ' assigning the same instance raises nothing.
            If _PatchBayLink Is Nothing OrElse Not _PatchBayLink.Equals(value) Then
                _PatchBayLink = value
                NotifyPropertyChanged("PatchBayLink")
            End If
        End Set
    End Property

    Private _Device1 As DeviceBase
    Public Property Device1 As DeviceBase
        Get
            Return _Device1
        End Get
        Set(value As DeviceBase)
            ' Because of the Nothing test on the old value, the setter also runs when both old and
            ' new values are Nothing. So in the constructor an unmatched device still clears
            ' Lines1 and writes 0.
            If _Device1 Is Nothing OrElse Not _Device1.Equals(value) Then
                _Device1 = value
                NotifyPropertyChanged("Device1")
                If _Device1 Is Nothing Then
                    ' The existing collection is emptied in place rather than replaced, so bound
                    ' views get CollectionChanged instead of a Lines1 property change.
                    Lines1.Clear()
                    Me.PatchBayLink.Device1Reference = 0
                Else
                    ' A fresh HWLineViewModel is built for every line of the new device, including
                    ' lines of any type.
                    Me.Lines1 = New ObservableCollection(Of HWLineViewModel)(_Device1.Lines.Select(Function(li) New HWLineViewModel(Me.Device1, li, _Parent)))
                    ' The link stores the device's DeviceReference number, not the device object.
                    Me.PatchBayLink.Device1Reference = _Device1.DeviceReference
                End If
            End If
        End Set
    End Property

    Private _Device2 As DeviceBase
    Public Property Device2 As DeviceBase
        Get
            Return _Device2
        End Get
        Set(value As DeviceBase)
            If _Device2 Is Nothing OrElse Not _Device2.Equals(value) Then
                _Device2 = value
                NotifyPropertyChanged("Device2")
                If _Device2 Is Nothing Then
                    Lines2.Clear()
                    Me.PatchBayLink.Device2Reference = 0
                Else
                    ' The second end may only be an input line.
                    Me.Lines2 = New ObservableCollection(Of HWLineViewModel)(_Device2.Lines.Where(Function(li) li.LineType = HardwareLineTypeEnum.Input).Select(Function(li) New HWLineViewModel(Me.Device2, li, _Parent)))
                    Me.PatchBayLink.Device2Reference = _Device2.DeviceReference
                End If
            End If
        End Set
    End Property

    Private _Line1 As HWLineViewModel
    Public Property Line1 As HWLineViewModel
        Get
            Return _Line1
        End Get
        Set(value As HWLineViewModel)
            If _Line1 Is Nothing OrElse Not _Line1.Equals(value) Then
                _Line1 = value
                NotifyPropertyChanged("Line1")
                If _Line1 Is Nothing Then
                    Me.PatchBayLink.Line1Reference = 0
                Else
                    ' Only the LineIndex is kept in the link; together with Device1Reference it
                    ' identifies the first end.
                    Me.PatchBayLink.Line1Reference = _Line1.Line.LineIndex
                End If
            End If
        End Set
    End Property

    Private _Line2 As HWLineViewModel
    Public Property Line2 As HWLineViewModel
        Get
            Return _Line2
        End Get
        Set(value As HWLineViewModel)
            If _Line2 Is Nothing OrElse Not _Line2.Equals(value) Then
                _Line2 = value
                NotifyPropertyChanged("Line2")
                If _Line2 Is Nothing Then
                    Me.PatchBayLink.Line2Reference = 0
                Else
                    ' The second end is stored the same way: a line index paired with
                    ' Device2Reference.
                    Me.PatchBayLink.Line2Reference = _Line2.Line.LineIndex
                End If
            End If
        End Set
    End Property

    Private _Devices1 As New ObservableCollection(Of DeviceBase)
    Public Property Devices1 As ObservableCollection(Of DeviceBase)
        Get
            Return _Devices1
        End Get
        Set(value As ObservableCollection(Of DeviceBase))
            ' All collection properties use this pattern: replacing the whole collection raises a
            ' property change, while edits inside it raise only the collection's own events.
            If _Devices1 Is Nothing OrElse Not _Devices1.Equals(value) Then
                _Devices1 = value
                NotifyPropertyChanged("Devices1")
            End If
        End Set
    End Property

    Private _Devices2 As New ObservableCollection(Of DeviceBase)
    Public Property Devices2 As ObservableCollection(Of DeviceBase)
        Get
            Return _Devices2
        End Get
        Set(value As ObservableCollection(Of DeviceBase))
            If _Devices2 Is Nothing OrElse Not _Devices2.Equals(value) Then
                _Devices2 = value
                NotifyPropertyChanged("Devices2")
            End If
        End Set
    End Property

    Private _Lines1 As New ObservableCollection(Of HWLineViewModel)
    Public Property Lines1 As ObservableCollection(Of HWLineViewModel)
        Get
            Return _Lines1
        End Get
        Set(value As ObservableCollection(Of HWLineViewModel))
            If _Lines1 Is Nothing OrElse Not _Lines1.Equals(value) Then
                _Lines1 = value
                NotifyPropertyChanged("Lines1")
            End If
        End Set
    End Property

    Private _Lines2 As New ObservableCollection(Of HWLineViewModel)
    Public Property Lines2 As ObservableCollection(Of HWLineViewModel)
        Get
            Return _Lines2
        End Get
        Set(value As ObservableCollection(Of HWLineViewModel))
            If _Lines2 Is Nothing OrElse Not _Lines2.Equals(value) Then
                _Lines2 = value
                NotifyPropertyChanged("Lines2")
            End If
        End Set
    End Property

    Private _ActivationDevices As New ObservableCollection(Of DeviceBase)
    Public Property ActivationDevices As ObservableCollection(Of DeviceBase)
        Get
            Return _ActivationDevices
        End Get
        Set(value As ObservableCollection(Of DeviceBase))
            If _ActivationDevices Is Nothing OrElse Not _ActivationDevices.Equals(value) Then
                _ActivationDevices = value
                NotifyPropertyChanged("ActivationDevices")
            End If
        End Set
    End Property

    Private _ActivationLines As New ObservableCollection(Of HWLineViewModel)
    Public Property ActivationLines As ObservableCollection(Of HWLineViewModel)
        Get
            Return _ActivationLines
        End Get
        Set(value As ObservableCollection(Of HWLineViewModel))
            If _ActivationLines Is Nothing OrElse Not _ActivationLines.Equals(value) Then
                _ActivationLines = value
                NotifyPropertyChanged("ActivationLines")
            End If
        End Set
    End Property

    Private _ActivationDevice As DeviceBase
    Public Property ActivationDevice As DeviceBase
        Get
            Return _ActivationDevice
        End Get
        Set(value As DeviceBase)
            If _ActivationDevice Is Nothing OrElse Not _ActivationDevice.Equals(value) Then
                _ActivationDevice = value
                NotifyPropertyChanged("ActivationDevice")
                If _ActivationDevice Is Nothing Then
                    ' The activation lines are cleared in place, and the device index is reset to
                    ' 0, the same value used for the two link ends.
                    ActivationLines.Clear()
                    Me.PatchBayLink.ActivationDeviceIndex = 0
                Else
                    ' Unlike Lines2, this list takes every line of the device, whatever its type.
                    ActivationLines = New ObservableCollection(Of HWLineViewModel)(ActivationDevice.Lines.Select(Function(li) New HWLineViewModel(_ActivationDevice, li, _Parent)))
                    Me.PatchBayLink.ActivationDeviceIndex = _ActivationDevice.DeviceReference
                End If
            End If
        End Set
    End Property

    Private _ActivationLine As HWLineViewModel
    Public Property ActivationLine As HWLineViewModel
        Get
            Return _ActivationLine
        End Get
        Set(value As HWLineViewModel)
            If _ActivationLine Is Nothing OrElse Not _ActivationLine.Equals(value) Then
                _ActivationLine = value
                NotifyPropertyChanged("ActivationLine")
                If _ActivationLine Is Nothing Then
                    ' An empty activation line is stored as -1, while empty link ends are stored
                    ' as 0.
                    Me.PatchBayLink.ActivationLineNumber = -1
                Else
                    Me.PatchBayLink.ActivationLineNumber = _ActivationLine.Line.LineIndex
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The command is built with the field initializer, so it exists before the constructor body
    ''' runs.
    ''' </summary>
    Private _GenerateScriptCommand As New DelegateCommand(AddressOf GenerateScript, AddressOf CanGenerateScript)
    Public ReadOnly Property GenerateScriptCommand As DelegateCommand
        Get
            Return _GenerateScriptCommand
        End Get
    End Property

    Private Function CanGenerateScript() As Boolean
        ' The command is always enabled, so problems surface only when it runs, through Validate
        ' and the error report.
        Return True
    End Function

    Private Sub GenerateScript()
        Try
            ' Validate throws on the first problem, so the window is never created for an
            ' incomplete or conflicting link.
            Validate()
            Dim window As New ScriptViewerWindow With {.Owner = _Parent, .PatchBayLink = Me.PatchBayLink}
            window.ShowDialog()
        Catch ex As Exception
            ' Any exception from validation or from the dialog is shown to the user under the same
            ' error heading instead of propagating.
            ReportError(HWConfigResources.ErrValidatingPatchBayLinkText, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order and the first failure throws, with its resource text as the
    ''' message: the four selections, then the constrained activation rules, then the two-way rule,
    ''' then self-patching.
    ''' </summary>
    Public Sub Validate()
        If Device1 Is Nothing Then Throw New Exception(HWConfigResources.SelectDevice1Text)
        If Line1 Is Nothing Then Throw New Exception(HWConfigResources.SelectLine1Text)
        If Device2 Is Nothing Then Throw New Exception(HWConfigResources.SelectDevice2Text)
        If Line2 Is Nothing Then Throw New Exception(HWConfigResources.SelectLine2Text)
        If ActivationType = PatchBayLink.ActivationTypeEnum.Constrained Then
            If ActivationDevice Is Nothing Then Throw New Exception(HWConfigResources.ConstrainedActivationDeviceRequiredText)
            If ActivationLine Is Nothing Then Throw New Exception(HWConfigResources.ConstrainedActivationLineRequiredText)
            If ActivationDevice.DeviceReference = Device1.DeviceReference AndAlso ActivationLine.Line.LineIndex = Line1.Line.LineIndex Then Throw New Exception(HWConfigResources.ErrCannotConstrainToLinkLineText)
            If ActivationDevice.DeviceReference = Device2.DeviceReference AndAlso ActivationLine.Line.LineIndex = Line2.Line.LineIndex Then Throw New Exception(HWConfigResources.ErrCannotConstrainToLinkLineText)
        End If
        ' In a two-way link, an Output line at either end throws.
        If Direction = PatchBayLink.DirectionEnum.TwoWay Then
            If Line1.Line.LineType = HardwareLineTypeEnum.Output OrElse Line2.Line.LineType = HardwareLineTypeEnum.Output Then Throw New Exception(HWConfigResources.ErrNoTwoWayLinkOnInputLineText)
        End If
        If Device1.DeviceReference = Device2.DeviceReference AndAlso Line1.Line.LineIndex = Line2.Line.LineIndex Then Throw New Exception(HWConfigResources.ErrNoPatchLineToItselfText)
    End Sub

End Class
End Namespace
