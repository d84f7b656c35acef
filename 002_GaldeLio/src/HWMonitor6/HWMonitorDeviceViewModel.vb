Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports GaldeLio.HardwareServiceCore6

Namespace HWMonitor6
	''' <summary>
	''' Wraps one hardware device for binding, together with its collection of line view models and
	''' a composed description string.
	''' </summary>
	Public Class HWMonitorDeviceViewModel
		Implements INotifyPropertyChanged

		Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
				 Implements INotifyPropertyChanged.PropertyChanged

		Protected Friend Sub NotifyPropertyChanged(propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		Private _Device As DeviceBase
		Public Property Device As DeviceBase
			Get
				Return _Device
			End Get
			Set(value As DeviceBase)
				' A change is raised only when the new reference differs by Equals. While the
				' field is still empty, any assignment notifies, even one of Nothing.
				If _Device Is Nothing OrElse Not _Device.Equals(value) Then
					_Device = value
					NotifyPropertyChanged("Device")
				End If
			End Set
		End Property

		Private _Lines As ObservableCollection(Of HWMonitorLineViewModel)
		Public Property Lines As ObservableCollection(Of HWMonitorLineViewModel)
			Get
				' The collection is created lazily, so this getter never returns Nothing, even
				' after Nothing was assigned.
				If _Lines Is Nothing Then
					_Lines = New ObservableCollection(Of HWMonitorLineViewModel)
				End If
				Return _Lines
			End Get
			Set(value As ObservableCollection(Of HWMonitorLineViewModel))
				If _Lines Is Nothing OrElse Not _Lines.Equals(value) Then
					' The old collection is cleared before it is replaced, so any other holder of
					' that same instance sees it emptied too. Assigning the same instance again
					' changes nothing, because Equals matches.
					_Lines?.Clear()
					_Lines = value
					NotifyPropertyChanged("Lines")
				End If
			End Set
		End Property

		Public ReadOnly Property DeviceDescription As String
			Get
				' Device must be set before this is read. Each device type appends its own address
				' suffix, and each DirectCast relies on Type matching the concrete class.
				' AeqReceiveGpo and any unlisted type append nothing. For example, an RS232 device
				' described as Relay on port COM3 with reference 2 yields "(Ref: 2) Relay (COM3)".
				With (Device)
					Dim fullDescription = .Description
					If .Type = DeviceBase.HardwareDeviceTypeEnum.RS232 Then
						Dim serialDevice = DirectCast(Device, RS232Device)
						fullDescription &= " (" & serialDevice.PortName & ")"
					ElseIf .Type = DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi Then
						fullDescription &= " (ID: " & .DeviceHandle & ")"
					ElseIf .Type = DeviceBase.HardwareDeviceTypeEnum.KMTronic Then
						Dim kmDevice = DirectCast(Device, KMTronicDevice)
						If kmDevice.KMtronicDeviceType = KMTronicDevice.DeviceTypeEnum.LAN Then
							fullDescription &= " (UDP: " & kmDevice.LanIPAddress & ")"
						Else
							fullDescription &= " (USB: " & kmDevice.PortName & ")"
						End If
					ElseIf .Type = DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo Then
					ElseIf .Type = DeviceBase.HardwareDeviceTypeEnum.AeqSendGpi Then
						Dim sendAeqDevice = DirectCast(Device, SendAEQVirtualGPI)
						fullDescription &= " (" & sendAeqDevice.IPAddress & ")"
					End If
					fullDescription = String.Format("(Ref: {0}) {1}", .DeviceReference, fullDescription)

					Return fullDescription
				End With
			End Get

		End Property

		Public Sub New(ByVal device As DeviceBase)
			Me.Device = device
		End Sub
	End Class

End Namespace
