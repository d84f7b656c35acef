Imports GaldeLio.HardwareServiceCore6
Namespace HWMonitor6
	''' <summary>
	''' A plain record that ties a device reference and a line number to the line's state and its
	''' view model. The constructor sets only those four, so LineIsOn, LastChangeUtc and both change
	''' sources stay at their type defaults until a caller assigns them.
	''' </summary>
	Public Class HWMonitorLineMap
		Public Property DeviceReference As Integer
		Public Property LineNumber As Integer
		Public Property LineState As HardwareLineStateEnum
		Public Property LineIsOn As Boolean
		Public Property LineViewModel As HWMonitorLineViewModel

		Public Property LastChangeUtc As System.DateTime
		Public Property ChangingSource As Global.GaldeLio.HardwareServiceCore6.HardwareShared.LineChangeSourceEnum
		Public Property LastChangedSource As Global.GaldeLio.HardwareServiceCore6.HardwareShared.LineChangeSourceEnum

		Public Sub New(ByVal deviceReference As Integer, ByVal lineNumber As Integer, ByVal state As HardwareLineStateEnum, ByVal vm As HWMonitorLineViewModel)
			Me.DeviceReference = deviceReference
			Me.LineNumber = lineNumber
			Me.LineState = (state)
			Me.LineViewModel = vm
		End Sub
	End Class
End Namespace
