' Presents one hardware device to a WPF configuration window: its type, a caption, a decorated
' description and one HWLineViewModel per device line. Assigning Device is the central step. It
' rebuilds Lines, resets Caption and announces the values derived from the device, and the
' WithEvents field moves the Description listener to the new device. The parent window is passed
' on to each line view model so their dialogs are owned by it.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.HardwareServiceCore6
Imports Prism.Commands

Namespace HWConfig6
    Public Class HWDeviceViewModel
        Implements INotifyPropertyChanged


        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' _Parent must be set before Device, because the Device setter builds the line view models
        ''' with _Parent; reversed, each line would get Nothing as its window. A Nothing device
        ''' still runs the setter, which leaves Lines empty and Caption Nothing.
        ''' </summary>
        Public Sub New(device As DeviceBase, parent As Window, isNew As Boolean)
            _Parent = parent
            Me.Device = device
            Me.IsNew = isNew
        End Sub

        Private _Parent As Window

        ''' <summary>
        ''' Only a change of the device's Description is relayed, and only as a notice for
        ''' DeviceDescription.
        ''' </summary>
        Private Sub _Device_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Device.PropertyChanged
            If e.PropertyName = NameOf(DeviceBase.Description) Then
                NotifyPropertyChanged(NameOf(DeviceDescription))
            End If
        End Sub

        ''' <summary>
        ''' Nothing yields False. RS232, VirtualNetwork, BmcmUsbPio, KMTronic, BrSwitcher and
        ''' AeqSendGpi report True. Disabled has an empty case and reaches the final Return False,
        ''' as does any unlisted type.
        ''' </summary>
        Public ReadOnly Property HasDeviceConfiguration As Boolean
            Get
                If Me.Device Is Nothing Then
                    Return False
                End If
                Select Case Me.DeviceType
                    Case DeviceBase.HardwareDeviceTypeEnum.Disabled
                    Case DeviceBase.HardwareDeviceTypeEnum.Joystick
                        Return False
                    Case DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi
                        Return False
                    Case DeviceBase.HardwareDeviceTypeEnum.RS232
                        Return True
                    Case DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork
                        Return True
                    Case DeviceBase.HardwareDeviceTypeEnum.BmcmUsbPio
                        Return True
                    Case DeviceBase.HardwareDeviceTypeEnum.KMTronic
                        Return True
                    Case DeviceBase.HardwareDeviceTypeEnum.BrSwitcher
                        Return True
                    Case DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo
                        Return False
                    Case DeviceBase.HardwareDeviceTypeEnum.AeqSendGpi
                        Return True
                    Case DeviceBase.HardwareDeviceTypeEnum.XKeys
                        Return False
                End Select
                Return False
            End Get
        End Property

        Private _IsNew As Boolean

        Public Property IsNew As Boolean
            Get
                Return _IsNew
            End Get
            Set(value As Boolean)
                If Not _IsNew.Equals(value) Then
                    _IsNew = value
                    NotifyPropertyChanged(NameOf(IsNew))
                End If
            End Set
        End Property

        Private _Caption As String
        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(value As String)
                ' While the stored caption is Nothing, any value is taken and announced, even
                ' Nothing again; otherwise only a different string raises a notice.
                If (_Caption Is Nothing OrElse Not _Caption.Equals(value)) Then
                    _Caption = value
                    NotifyPropertyChanged(NameOf(Caption))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reports Disabled when no device is set, so readers of the type need no null check.
        ''' </summary>
        Public ReadOnly Property DeviceType As DeviceBase.HardwareDeviceTypeEnum
            Get
                If _Device Is Nothing Then
                    Return DeviceBase.HardwareDeviceTypeEnum.Disabled
                Else
                    Return _Device.Type
                End If
            End Get
        End Property


        ''' <summary>
        ''' Because of WithEvents, each assignment detaches _Device_PropertyChanged from the old
        ''' device and attaches it to the new one.
        ''' </summary>
        Private WithEvents _Device As DeviceBase

        Public Property Device As DeviceBase
            Get
                Return _Device
            End Get
            Set(value As DeviceBase)
                ' A Nothing current device always passes this check, so the first assignment runs
                ' even when the value is Nothing.
                If (_Device Is Nothing OrElse Not _Device.Equals(value)) Then
                    _Device = value
                    NotifyPropertyChanged(NameOf(Device))
                    If _Device Is Nothing Then
                        Lines.Clear()
                        Caption = Nothing
                    Else
                        ' The existing list is emptied and refilled in place, one HWLineViewModel
                        ' per device line in the device's order; Lines itself is not reassigned,
                        ' so no Lines notice is raised.
                        Me.Lines.Clear()
                        For Each theLine As Line In _Device.Lines
                            Me.Lines.Add(New HWLineViewModel(_Device, theLine, _Parent))
                        Next
                        Caption = _Device.Description
                    End If
                    ' Both values are computed from the device, so they are announced after it
                    ' changes.
                    NotifyPropertyChanged(NameOf(DeviceType))
                    NotifyPropertyChanged(NameOf(HasDeviceConfiguration))
                End If
            End Set
        End Property


        Private _Lines As New List(Of HWLineViewModel)
        Public Property Lines As List(Of HWLineViewModel)
            Get
                Return _Lines
            End Get
            Set(value As List(Of HWLineViewModel))
                If (_Lines Is Nothing OrElse Not _Lines.Equals(value)) Then
                    _Lines = value
                    NotifyPropertyChanged(NameOf(Lines))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Appends a type-specific suffix and, for a missing device, a marker to the description.
        ''' For example an RS232 device described as Relay on port COM3 with Missing availability
        ''' gives Relay (COM3) (Missing). The casts assume Type matches the concrete device class; a
        ''' mismatch throws at the cast.
        ''' </summary>
        Public ReadOnly Property DeviceDescription() As String
            Get
                If Device Is Nothing Then
                    Return Nothing
                End If

                Dim asText As String = Device.Description

                Select Case Device.Type
                    Case DeviceBase.HardwareDeviceTypeEnum.RS232
                        asText &= " (" & CType(Device, RS232Device).PortName & ")"
                    Case DeviceBase.HardwareDeviceTypeEnum.KMTronic
                        Dim km As KMTronicDevice = Device
                        ' A LAN KMTronic device is shown by its IP address, any other by its port
                        ' name.
                        If km.KMtronicDeviceType = KMTronicDevice.DeviceTypeEnum.LAN Then
                            asText &= " (UDP: " & km.LanIPAddress & ")"
                        Else
                            asText &= " (USB: " & km.PortName & ")"
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi
                        asText &= " (ID: " & Device.DeviceHandle & ")"
                    Case DeviceBase.HardwareDeviceTypeEnum.AeqSendGpi
                        asText &= " (" & CType(Device, SendAEQVirtualGPI).IPAddress & ")"
                End Select

                ' Only Missing changes the text. Enabled and Disabled add nothing.
                Select Case Device.Availability
                    Case DeviceBase.AvailabilityEnum.Missing
                        asText &= " (Missing)"
                    Case DeviceBase.AvailabilityEnum.Enabled
                    Case DeviceBase.AvailabilityEnum.Disabled
                End Select

                Return asText

            End Get
        End Property

        ''' <summary>
        ''' Integer codes for device types, with the same member names as the
        ''' DeviceBase.HardwareDeviceTypeEnum values used above.
        ''' </summary>
        Public Enum HardwareDeviceTypeEnum As Integer
            Disabled = 0
            Joystick = 1
            AdvantechDAQNavi = 2
            RS232 = 3
            VirtualNetwork = 4
            BmcmUsbPio = 5
            KMTronic = 6
            BrSwitcher = 7
            AeqReceiveGpo = 8
            AeqSendGpi = 9
            XKeys = 10
        End Enum

    End Class
End Namespace
